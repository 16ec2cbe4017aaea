Namespace PolstWebApp.Apps

    Public Class PolstMaster
        Inherits System.Web.UI.MasterPage

        Protected WithEvents mnuMain As Global.System.Web.UI.WebControls.Menu

        ''' <summary>The menu is disabled while a call is going on.</summary>
        Public Property EnableMenu() As Boolean
            Get
                Return mnuMain.Enabled
            End Get
            Set(ByVal Value As Boolean)
                mnuMain.Enabled = Value
            End Set
        End Property

    End Class

End Namespace
