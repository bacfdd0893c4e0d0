' Replacement for the script control (ProgID "MSScriptControl.ScriptControl"): its CodeObject runs
' JavaScript's own global functions in the Jint engine. Only the members that Jamila calls are here.
Namespace MSScriptControl
    Public Class ScriptControl
        Private ReadOnly code As New ScriptCodeObject()

        Public Property Language As String

        Public ReadOnly Property CodeObject() As ScriptCodeObject
            Get
                Return code
            End Get
        End Property
    End Class

    Public Class ScriptCodeObject
        Private ReadOnly engine As New Jint.Engine()

        Public Function encodeURIComponent(ByVal text As String) As String
            Return engine.Invoke("encodeURIComponent", text).ToString()
        End Function

        Public Function decodeURIComponent(ByVal text As String) As String
            Return engine.Invoke("decodeURIComponent", text).ToString()
        End Function
    End Class
End Namespace
