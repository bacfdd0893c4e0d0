' Stand-ins for the add-in contracts that InfoPath's form code is built against: the VSTA entry
' point attribute and System.AddIn's argument array contract, which Mono doesn't have. They carry
' nothing: the host here creates the form code directly.
Namespace Microsoft.VisualStudio.Tools.Applications.Contract
    <AttributeUsage(AttributeTargets.Class)> _
    Public Class EntryPointAttribute
        Inherits Attribute

        Public Sub New(ByVal index As Integer)
        End Sub
    End Class
End Namespace

Namespace System.AddIn.Contract.Collections
    Public Interface IRemoteArgumentArrayContract
    End Interface
End Namespace
