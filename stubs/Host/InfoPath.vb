' Stand-in for Microsoft InfoPath, the host program that loads form code. InfoPath itself is not
' rebuilt: these are only the types and members that the form code uses, so that a host (the
' example or a test) can open, click and close a form.
Namespace Microsoft.Office.InfoPath

    ''' <summary>What InfoPath hands to a button's Clicked handler.</summary>
    Public Class ClickedEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>The running InfoPath application, one for the host.</summary>
    Public Class Application
    End Class

    ''' <summary>The event manager of one open form.</summary>
    Public Class EventManager
    End Class

    ''' <summary>
    ''' The host's side of a form's life: Start runs OnStartup and then FinishInitialization,
    ''' Close runs OnShutdown, and GetHostObject gives the form the host's objects.
    ''' </summary>
    Public MustInherit Class XmlFormHostItem
        Private Shared ReadOnly hostApplication As New Application()
        Private ReadOnly formEventManager As New EventManager()

        Protected Sub New(ByVal initArgs As System.AddIn.Contract.Collections.IRemoteArgumentArrayContract)
        End Sub

        Protected MustOverride ReadOnly Property PrimaryCookie() As String

        Public Sub Start()
            OnStartup()
            FinishInitialization()
        End Sub

        Public Sub Close()
            OnShutdown()
        End Sub

        Protected Overridable Sub OnStartup()
        End Sub

        Protected Overridable Sub FinishInitialization()
        End Sub

        Protected Overridable Sub OnShutdown()
        End Sub

        Protected Function GetHostObject(ByVal primaryType As String, ByVal cookie As String) As Object
            Select Case primaryType
                Case GetType(Application).FullName
                    Return hostApplication
                Case GetType(EventManager).FullName
                    Return formEventManager
            End Select
            Return Nothing
        End Function
    End Class

End Namespace
