' Subclasses AxHost so its protected conversion from a .NET Image to an OLE IPictureDisp can be
' called from outside.
Option Strict Off
Option Explicit On
Imports System.Windows.Forms

Public Class PictureHost
	Inherits AxHost

	''' <summary>
	''' AxHost's constructor requires a CLSID string, so this passes it straight through.
	''' </summary>
	Sub New(ByVal clsid As String)
		MyBase.New(clsid)
	End Sub

	Function GetPictureDisp(ByVal image As System.Drawing.Image) As stdole.IPictureDisp
		Return GetIPictureDispFromPicture(image)
	End Function
End Class
