''' <summary>
''' Base for applications hosted in a Flash control.
''' </summary>
Public MustInherit Class AbstractFlashApplication
    Inherits AbstractApplication(Of AxShockwaveFlashObjects.AxShockwaveFlash)

    ' The printer chosen for the documents this application prints.
    Public PrintDialog1 As New PrintDialog

    ' A module of the Torriria framework.
    Private ReadOnly moduleFramework As Boolean

    Public Sub New(ByVal applicationName As String, ByVal applicationType As String, ByVal applicationUrl As String, ByVal applicationTitle As String, ByVal moduleFramework As Boolean)
        MyBase.New(applicationName, applicationType, applicationUrl, applicationTitle)
        Me.moduleFramework = moduleFramework
    End Sub

    ''' <summary>
    ''' Whether the application (this one when Nothing) is a module of the Torriria framework.
    ''' </summary>
    Public Function isModuleFramework(ByVal application As IAbstractApplication) As Boolean
        If application Is Nothing Then application = Me
        Return TypeOf application Is AbstractFlashApplication AndAlso CType(application, AbstractFlashApplication).moduleFramework
    End Function

End Class
