' Stand-in for Windows' scripting shell, the COM object WScript.Shell, which is not here: the two
' members the add-in calls, handed on to Microsoft.Win32.Registry.

Namespace IWshRuntimeLibrary

    <ProgId("WScript.Shell")>
    Public Class WshShell

        ''' <summary>
        ''' Splits "HKCU\key\value" into the key under HKEY_CURRENT_USER and the value's name. A path
        ''' ending in "\" names a key, and its value's name is "", the default value.
        ''' </summary>
        Private Shared Function KeyOf(ByVal path As String, ByRef valueName As String) As String
            If Not path.StartsWith("HKCU\") Then Throw New COMException("Invalid root in registry key """ & path & """.")
            Dim cut = path.LastIndexOf("\"c)
            valueName = path.Substring(cut + 1)
            Return path.Substring(5, cut - 5)
        End Function

        ''' <summary>Throws, as WScript.Shell does, when the value is not there.</summary>
        Public Function RegRead(ByVal Name As String) As Object
            Dim valueName As String = Nothing
            Using key = Registry.CurrentUser.OpenSubKey(KeyOf(Name, valueName))
                Dim value = If(key Is Nothing, Nothing, key.GetValue(valueName))
                If value Is Nothing Then Throw New COMException("Unable to open registry key """ & Name & """ for reading.")
                Return value
            End Using
        End Function

        ''' <summary>Creates the key if need be and sets the value, REG_BINARY as the integer's bytes.</summary>
        Public Sub RegWrite(ByVal Name As String, ByVal Value As Object, Optional ByVal Type As String = "REG_SZ")
            Dim valueName As String = Nothing
            Using key = Registry.CurrentUser.CreateSubKey(KeyOf(Name, valueName))
                If Type = "REG_BINARY" Then
                    key.SetValue(valueName, BitConverter.GetBytes(CInt(Value)), RegistryValueKind.Binary)
                Else
                    key.SetValue(valueName, Value)
                End If
            End Using
        End Sub
    End Class

End Namespace
