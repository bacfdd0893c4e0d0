Imports System.Net
Imports System.Windows.Forms

Public Class FormTests

    <Fact>
    Public Sub OpeningTheFormRaisesStartupWithHostObjectsAndClosingRaisesShutdown()
        Dim form As New 施工管理_受注.FormCode(Nothing)
        Dim raised As New List(Of String)
        ' The handler records whether Application and EventManager are both set when Startup
        ' fires, so "Startup True" fails if either is still Nothing then.
        AddHandler form.Startup, Sub() raised.Add("Startup " & (form.Application IsNot Nothing And form.EventManager IsNot Nothing))
        AddHandler form.Shutdown, Sub() raised.Add("Shutdown")
        form.Start()
        form.Close()
        ' This checks that each event is raised once, Startup before Shutdown.
        Assert.Equal(New String() {"Startup True", "Shutdown"}, raised)
    End Sub

    <Fact>
    Public Sub ClickingBtnJamilaShowsTheEchoReplyInAMessageBox()
        Dim shown As String = Nothing
        ' Ticks only inside the message box's loop, which starts after the reply came.
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    ' Ticks before any form is open do nothing, so the timer keeps
                                    ' polling until the box appears.
                                    If Application.OpenForms.Count = 0 Then Return
                                    Dim box As Form = Application.OpenForms(0)
                                    ' Mono's message box keeps its text in this field.
                                    shown = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
                                    box.Close()
                                End Sub
        Dim proxy As IWebProxy = WebRequest.DefaultWebProxy
        ' The test server answers for any host name, so every request through the default proxy
        ' reaches it.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & TestServer.Port)
        closer.Start()
        Try
            Call New JamilaSample.FormCode().btnJamila_Clicked(Nothing, New Microsoft.Office.InfoPath.ClickedEventArgs())
        Finally
            closer.Stop()
            ' Restoring the proxy in Finally keeps later tests off the test server even if the
            ' click raised.
            WebRequest.DefaultWebProxy = proxy
        End Try
        ' If no box was ever seen, shown stays Nothing and this fails.
        Assert.Equal("TESTDESU", shown)
    End Sub
End Class
