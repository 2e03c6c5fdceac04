' Stand-in for the VSTO runtime: Microsoft.Office.Tools.AddInBase, the base of an add-in's ThisAddIn.
' The host program plays Office and the VSTO loader: it creates the add-in with the host
' application, then calls Start, GetAutomationObject and [Stop], as Office does when it loads the
' add-in (its ribbons load before Startup), when a caller reads COMAddIn.Object and when it closes.
Namespace Microsoft.Office.Tools

    Public MustInherit Class AddInBase

        Private ReadOnly m_HostApplication As Object

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Sub New(hostApplication As Object)
            m_HostApplication = hostApplication
        End Sub

        ''' <summary>The application that loads the add-in.</summary>
        Protected Function GetHostItem(Of T)() As T
            Return DirectCast(m_HostApplication, T)
        End Function

        ''' <summary>Sets up the add-in's generated fields; runs before Startup.</summary>
        Protected Overridable Sub Initialize()
        End Sub

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        ''' <summary>The object that COMAddIn.Object hands to other programs; none by default.</summary>
        Protected Overridable Function RequestComAddInAutomationService() As Object
            Return Nothing
        End Function

        ''' <summary>The add-in's ribbons; none by default.</summary>
        Protected Overridable Function CreateRibbonObjects() As Ribbon.RibbonBase()
            Return {}
        End Function

        ''' <summary>Loader: sets the add-in up, loads its ribbons as Office does, and raises Startup.</summary>
        Public Sub Start()
            Initialize()
            For Each r In CreateRibbonObjects()
                r.PerformLoad()
            Next
            OnStartup()
        End Sub

        ''' <summary>Loader: raises Shutdown.</summary>
        Public Sub [Stop]()
            OnShutdown()
        End Sub

        ''' <summary>Office: the add-in's automation object, as COMAddIn.Object returns it.</summary>
        Public Function GetAutomationObject() As Object
            Return RequestComAddInAutomationService()
        End Function

    End Class

End Namespace
