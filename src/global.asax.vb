Imports System.Web
Imports System.Web.SessionState
Imports System.ComponentModel

''' <summary>
''' Being Shared, these display settings have one copy for the whole application, so changing one at
''' runtime affects every request and user.
''' </summary>
Public Class GlobalParam
    Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    ''' <summary>
    ''' Report pages drop the first character and read the rest as hex, so keep the "#RRGGBB" form.
    ''' An empty string leaves grid headers uncoloured.
    ''' </summary>
    Public Shared AdminBGColor As String = "#507093"
    Public Shared AdminTableWidth As String = "90%"
    Public Shared BodyProp As String = " alink='blue' vlink='blue'"
    Public Shared DisabledTextColor As String = "#ececec"
    Public Shared YearType As Integer = 1 '1=Thai , 2=Office year
    Public Shared CompanyHeader As String = "Northwind Traders"

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is started
    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires at the beginning of each request
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires upon attempting to authenticate the use
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application ends
    End Sub

End Class
