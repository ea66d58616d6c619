''' <summary>
''' Hosts an application control in its own top-level window. The constructor links both ways: the
''' window takes the application's name as its title, registers itself as the application's parent
''' and places the application in Panel1. Closing happens in two stages. An ordinary close is
''' cancelled in the Closing handler and handed to the application's RequestClose, and only
''' Close(True) lets the window actually close.
''' </summary>
Public Class FormApplicationParent
    Implements IApplicationParent

    Private _application As IAbstractApplication
    Private _forceClosing As Boolean = False
    Private Event ApplicationClosed(ByVal sender As IApplicationParent) Implements IApplicationParent.ApplicationClosed
    Public Event ApplicationChanged(ByVal sender As IApplicationParent) Implements IApplicationParent.ApplicationChanged

    Public ReadOnly Property Application As IAbstractApplication Implements IApplicationParent.Application
        Get
            Return _application
        End Get
    End Property

    Public Sub New(app As IAbstractApplication)
        Me.InitializeComponent()
        Me.Text = app.ApplicationName
        _application = app
        _application.ApplicationParent = Me
        Me.Panel1.Controls.Add(_application)
    End Sub

    Public Sub Close(Optional ByVal force As Boolean = False) Implements IApplicationParent.Close
        Me._forceClosing = force
        MyBase.Close()
    End Sub

    ''' <summary>
    ''' Without force the close is cancelled and the application decides what happens; with force
    ''' the window's controls are cleared before it closes.
    ''' </summary>
    Private Sub FormApplicationParent_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Not Me._forceClosing Then
            e.Cancel = True
            Me._application.RequestClose()
        Else
            Me.Controls.Clear()
        End If
    End Sub

    Private Sub SortirToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles SortirToolStripMenuItem.Click
        Me._application.AttachApplication()
    End Sub

    Private Sub QuitterLapplicationToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles QuitterLapplicationToolStripMenuItem.Click
        ' This is a non-forced close, so it ends in the application's RequestClose rather than
        ' closing the window.
        Me.Close()
    End Sub

    Public Sub setAffichagePetiteResolution(choix As Boolean) Implements IApplicationParent.setAffichagePetiteResolution
        'Rien à faire pour un form applicaion Parent, la fenetre gere deja ca
    End Sub
End Class
