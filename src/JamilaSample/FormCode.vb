' On a button click, sets up a Jamila object with a fixed URL, calls callFunc with "echo" and one
' argument, and shows part of the result.
Option Explicit On

Imports System
Imports System.Windows.Forms
Imports Microsoft.Office.InfoPath

Namespace JamilaSample
Public Class FormCode

	Public Sub btnJamila_Clicked(ByVal sender As System.Object, ByVal e As Microsoft.Office.InfoPath.ClickedEventArgs)
		Dim jam As New Jamila
		Dim retArray As Object

		jam.initUrl("http://jamila.example/cgi-bin/jamila/testJamila.pl")
		retArray = jam.callFunc(New Object() {"echo", "TESTDESU"})
		' retArray is declared As Object, so index 1 is read through late binding at run time.
		MessageBox.Show(CStr(retArray(1)))
	End Sub
End Class
End Namespace
