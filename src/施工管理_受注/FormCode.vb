' Connects an InfoPath form to its add-in host. The constructor hands the host's argument contract
' to the base class, and OnStartup stores the Application and EventManager host objects in Friend
' fields. Startup is raised from FinishInitialization after the base work, and Shutdown is raised
' from OnShutdown before it.
Imports System

Namespace 施工管理_受注
	<Microsoft.VisualStudio.Tools.Applications.Contract.EntryPointAttribute(0)> _
	Public NotInheritable Class FormCode
		Inherits Microsoft.Office.InfoPath.XmlFormHostItem

		''' <summary>
		''' Both fields stay Nothing until OnStartup assigns them.
		''' </summary>
		Friend Application As Microsoft.Office.InfoPath.Application
		Friend EventManager As Microsoft.Office.InfoPath.EventManager

		Public Event Startup As System.EventHandler
		Public Event Shutdown As System.EventHandler

		<System.Diagnostics.DebuggerNonUserCode()> _
		<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
		Public Sub New(ByVal initArgs As System.AddIn.Contract.Collections.IRemoteArgumentArrayContract)
			MyBase.New(initArgs)
		End Sub

		<System.Diagnostics.DebuggerNonUserCode()> _
		<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
		Protected Overrides ReadOnly Property PrimaryCookie() As String
			Get
				Return "XmlForm"
			End Get
		End Property

		<System.Diagnostics.DebuggerNonUserCode()> _
		<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
		Protected Overrides Sub OnStartup()
			MyBase.OnStartup()
			' Each host object is looked up by type name and member name, and CType throws if the
			' returned object is of another type.
			Me.Application = CType(Me.GetHostObject("Microsoft.Office.InfoPath.Application", "Application"), Microsoft.Office.InfoPath.Application)
			Me.EventManager = CType(Me.GetHostObject("Microsoft.Office.InfoPath.EventManager", "EventManager"), Microsoft.Office.InfoPath.EventManager)
		End Sub

		<System.Diagnostics.DebuggerNonUserCode()> _
		<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
		Protected Overrides Sub FinishInitialization()
			MyBase.FinishInitialization()
			' Raised only after the base initialization returns.
			RaiseEvent Startup(Me, System.EventArgs.Empty)
		End Sub

		<System.Diagnostics.DebuggerNonUserCode()> _
		<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
		Protected Overrides Sub OnShutdown()
			' Raised before the base shutdown code is called, so handlers run first.
			RaiseEvent Shutdown(Me, System.EventArgs.Empty)
			MyBase.OnShutdown()
		End Sub

	End Class
End Namespace
