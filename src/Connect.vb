' Office COM add-in that prepares Excel when it loads: it clears shared flag slots 2 to 5, creates
' or reads a trial or licence record under its registry key, and adds a function-graph button to
' the Insert menu. OnConnection stores the host application and runs OnStartupComplete itself when
' the add-in loads after host startup. Clicking the button opens a Form4 bound to the application
' object, and flag slot 4 blocks a second one while it holds 1. On shutdown the add-in
' disconnects, removes its application event hooks and deletes the button, and any error is
' ignored.
Option Strict Off
Option Explicit On
Imports Microsoft.Office.Core
Imports Extensibility
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms

''' <summary>
''' The ProgId is the COM identity the host loads, and the button's OnAction in menuw refers to this
''' same ProgId.
''' </summary>
<GuidAttribute("DEFFA26B-FE75-4EF4-BAC7-69773AA5A05A"), ProgIdAttribute("ExcelFunctionGraph1.Connect")> _
Public Class Connect
    Implements Extensibility.IDTExtensibility2
    ''' <summary>
    ''' WithEvents lets MyCmdBar_Click receive the button's Click, and each assignment rebinds that
    ''' handler to the new button.
    ''' </summary>
    Private WithEvents MyCmdBar As Microsoft.Office.Core.CommandBarButton

    Dim applicationObject As Object
    Dim addInInstance As Object
    ''' <summary>
    ''' Set from Form4's resources in OnConnection before menuw reads the menu icon images from it.
    ''' </summary>
    Dim resources As System.Resources.ResourceManager

    Const ProjectNameS = "ExcelFunctionGraph"

    ''' <summary>
    ''' These names match the literal registry paths in TryWho and RegiIni. DOC949 holds the trial
    ''' marker or a user string, and DOC948 holds an encoded start date or the data MidD takes a
    ''' name from.
    ''' </summary>
    Private Const pSection As String = "DATA628"
    Private Const pKey1 As String = "DOC949"
    Private Const pKey2 As String = "DOC948"
    Private Const KeyStr = "DOC2R43"

    ''' <summary>
    ''' RegiIni writes this marker to DOC949 on first run, and TryWho compares against it to detect
    ''' trial mode.
    ''' </summary>
    Private Const TryUserStr = "PXDW&ES"
    ''' <summary>
    ''' RegiIni and TryWho preset this sentinel before RegRead, so a failed read leaves it in place
    ''' where it can be detected.
    ''' </summary>
    Private Const EmptyStr = "empty"

    ''' <summary>
    ''' Keys are written parent to child, because WScript.Shell RegWrite treats a path ending in a
    ''' backslash as a key.
    ''' </summary>
    Const CompanyNameR = "HKCU\Software\LANLARO\"
    Const ProjectNameP = "HKCU\Software\LANLARO\ExcelFunctionGraph\"
    Const ProjectNameR = "HKCU\Software\LANLARO\ExcelFunctionGraph\DATA628\"

    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
        Try

            DisConnectF()
            Remove_App_XEvent()

            ' Delete removes the button from the menu, and clearing the variable detaches the
            ' WithEvents Click handler.
            MyCmdBar.Delete()
            MyCmdBar = Nothing

        Catch e As Exception

        End Try
    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate

    End Sub

    'AddInが読み込まれた時に呼ばれます
    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
        Dim pv As String
        Dim pb As Boolean
        ' Resets slots 2 to 5 to 0 so that the Form2 and Form4 windows guarded by slots 2 and 4
        ' can open in this session.
        Set_MuxF(2, 0)

        Set_MuxF(3, 0)

        Set_MuxF(4, 0)
        Set_MuxF(5, 0)

        ' A first run writes trial data and counts as unlicensed. Otherwise TryWho returns
        ' "tryover", "tryuser" or "ErrorUser", or else the registered user string, and only that
        ' last result sets pb True.
        If RegiIni() = True Then
            pb = False
        Else
            pv = TryWho()
            If pv = "tryover" Then
                pb = False
            ElseIf pv = "tryuser" Then
                pb = False
            ElseIf pv = "ErrorUser" Then
                pb = False

            Else
                pb = True

            End If
        End If

        If pb = True Then
        Else
            If Get_MuxF(4) = 0 Then
            End If
        End If

        ' The menu is added whatever the licence outcome.
        menuw()
    End Sub

    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        On Error Resume Next

        ' On host shutdown the host has already called OnBeginShutdown, so cleanup runs here only
        ' for other disconnect modes.
        If RemoveMode <> Extensibility.ext_DisconnectMode.ext_dm_HostShutdown Then
            OnBeginShutdown(custom)

        End If

        applicationObject = Nothing
    End Sub

    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        resources = New System.Resources.ResourceManager(GetType(Form4))

        applicationObject = application

        addInInstance = addInInst

        ' With ext_cm_Startup the host calls OnStartupComplete itself later, but in any other mode
        ' it does not, so it runs here.
        If connectMode <> Extensibility.ext_ConnectMode.ext_cm_Startup Then
            OnStartupComplete(custom)
        End If
    End Sub

    ''' <summary>
    ''' Builds a Form3 only to read TextBox4's text as the check value for UserCheck, then
    ''' classifies the two registry values and passes the result to SetUserName.
    ''' </summary>
    Private Function TryWho() As String
        Dim okf As String
        Dim g As Form3
        g = New Form3
        okf = g.TextBox4.Text
        g = Nothing

        Dim uname As String
        Dim m As String
        Dim d As String

        m = EmptyStr
        d = EmptyStr

        Dim objShell As Object
        Try
            objShell = CreateObject("WScript.Shell")

            m = objShell.RegRead("HKCU\Software\LANLARO\ExcelFunctionGraph\DATA628\DOC949")

            d = objShell.RegRead("HKCU\Software\LANLARO\ExcelFunctionGraph\DATA628\DOC948")

            objShell = Nothing

        Catch err As ApplicationException
            MsgBox(err.ToString)
        End Try

        If m = TryUserStr Then
            Dim p04 As Date
            p04 = DecodeABCDate(d)

            ' Example: a start date of 1 March gives 15 March, so the trial is still valid on 15
            ' March and "tryover" from 16 March.
            If DateAdd(DateInterval.Day, 14, p04) < Now.Date Then
                TryWho = "tryover"
            Else
                TryWho = "tryuser"
            End If

        Else
            ' Outside trial mode, a name must come out of DOC948 and UserCheck must accept it with
            ' the DOC949 string, and then that string itself is returned.
            uname = MidD(d)
            If uname.Length > 0 Then
                If UserCheck(m, uname, okf) Then
                    TryWho = m
                Else
                    TryWho = "ErrorUser"
                End If
            Else
                TryWho = "ErrorUser"
            End If

        End If

        SetUserName(TryWho)

    End Function

    '新規レジストリの作成・初期設定
    Private Function RegiIni() As Boolean
        Dim objShell As Object
        Dim p1 As String
        Dim p2 As String

        p1 = EmptyStr
        p2 = EmptyStr
        Try
            objShell = CreateObject("WScript.Shell")
            objShell.RegWrite(CompanyNameR, 1, "REG_BINARY")

            objShell.RegWrite(ProjectNameP, 1, "REG_BINARY")
            objShell.RegWrite(ProjectNameR, 1, "REG_BINARY")

            p1 = objShell.RegRead("HKCU\Software\LANLARO\ExcelFunctionGraph\DATA628\DOC949")
            p2 = objShell.RegRead("HKCU\Software\LANLARO\ExcelFunctionGraph\DATA628\DOC948")

        Catch ex As Exception


        End Try

        ' The second read runs only if the first succeeds, so a missing DOC949 alone leaves both
        ' at the sentinel and counts as a first run.
        If p1 = EmptyStr AndAlso p2 = EmptyStr Then
            Try
                objShell.RegWrite("HKCU\Software\LANLARO\ExcelFunctionGraph\DATA628\DOC949", TryUserStr, "REG_SZ")

                objShell.RegWrite("HKCU\Software\LANLARO\ExcelFunctionGraph\DATA628\DOC948", _
                                  EncodeDateABC(Now.Date), "REG_SZ")

            Catch ex As Exception

            End Try


            RegiIni = True
        Else
            RegiIni = False
        End If

        objShell = Nothing

    End Function

    ''' <summary>
    ''' Loads the button icon and its mask as IPictureDisp objects, then finds the Insert menu of
    ''' the worksheet menu bar by its Japanese caption.
    ''' </summary>
    Private Sub menuw()
        Dim control As Object
        Dim controls As Object
        Dim ChartMenuIndex As Integer
        Dim TopMenu As Integer

        Dim mypicturedisp As stdole.IPictureDisp
        Dim mymaskpicturedisp As stdole.IPictureDisp

        Dim p As PictureHost
        Try
            p = New PictureHost("{DEFFA26B-FE75-4EF4-BAC7-69773AA5A05B}")

            'メニューのアイコンがマスク付きの場合
            mypicturedisp = p.GetPictureDisp(Me.resources.GetObject("PictureBox2.Image"))
            mymaskpicturedisp = p.GetPictureDisp(Me.resources.GetObject("PictureBox3.Image"))

            p = Nothing


        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        Try

            ' Only the Japanese captions match, and an exception here shows the failure message in
            ' the Catch below.
            controls = applicationObject.CommandBars("Worksheet Menu Bar").Controls("挿入(&I)")

            ChartMenuIndex = -1
            TopMenu = -1
            ' Records the index of the Chart item and of any function-graph button that is already
            ' on the menu.
            For Each control In controls.Controls

                If control.Caption = "グラフ(&H)..." Then
                    ChartMenuIndex = control.Index

                End If

                If control.Caption = "関数グラフ(&U)..." Then
                    TopMenu = control.Index
                End If
            Next

            ' An existing button is reused and rebound instead of adding a duplicate, and a new
            ' one goes just after Chart: with Chart at index 5 it is added before 6.
            If TopMenu <> -1 Then
                MyCmdBar = controls.Controls("関数グラフ(&U)...")
            ElseIf ChartMenuIndex <> -1 Then

                MyCmdBar = controls.Controls.Add(Type:=MsoControlType.msoControlButton, Before:=ChartMenuIndex + 1)
                With MyCmdBar
                    .Caption = "関数グラフ(&U)..."
                    ' The "!<ProgId>" form routes the click to this COM add-in and not to a macro.
                    .OnAction = "!<ExcelFunctionGraph1.Connect>"

                    .Tag = "関数グラフ(&U)..."
                    .Visible = True

                    .Picture = mypicturedisp
                    .Mask = mymaskpicturedisp

                End With
            Else

                MsgBox("メニューが追加できません(理由：メニューの構成が予想外)")

            End If

            controls = Nothing

        Catch ex As Exception
            MsgBox("メニューが追加できません(理由：メニューの構成が予想外)")
        End Try
    End Sub

    ''' <summary>
    ''' Opens Form4 only when slot 4 is 0 and then sets the slot to 1.
    ''' </summary>
    Private Sub MyCmdBar_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles MyCmdBar.Click
        Dim graphForm As Form4
        If Get_MuxF(4) = 0 Then
            graphForm = New Form4
            graphForm.SendAppObj(applicationObject)
            graphForm.Show()

            Set_MuxF(4, 1)

        End If
    End Sub

End Class
