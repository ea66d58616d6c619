' Holds a set of window options (top-most, hiding other windows, window state, location, size and
' modality) as read-only values fixed once at construction. Each property reads back a nullable
' backing field, and the constructor is the only code that sets them.
Imports System.Drawing

Public Class ApplicationDetachEventArgs
    Private _topMost As Boolean?
    Public ReadOnly Property TopMost As Boolean
        Get
            Return _topMost
        End Get
    End Property

    Private _hideOthers As Boolean?
    Public ReadOnly Property HideOthers As Boolean
        Get
            Return _hideOthers
        End Get
    End Property
    Private _windowState As FormWindowState?
    Public ReadOnly Property WindowState As FormWindowState
        Get
            Return _windowState
        End Get
    End Property
    Private _location As Point?
    Public ReadOnly Property Location As Point
        Get
            Return _location
        End Get
    End Property

    Private _size As Size?
    Public ReadOnly Property Size As Size
        Get
            Return _size
        End Get
    End Property
    Private _modal As Boolean?
    Public ReadOnly Property Modal As Boolean
        Get
            Return _modal
        End Get
    End Property
    ''' <summary>
    ''' Omitted arguments arrive as their type defaults: False, FormWindowState.Normal, a (0,0)
    ''' point and an empty size. Every nullable field is therefore always assigned, so the getters'
    ''' conversion back from the nullable never meets an empty value.
    ''' </summary>
    Public Sub New(Optional ByVal TopMost As Boolean = Nothing, Optional ByVal HideOthers As Boolean = Nothing, Optional ByVal WindowState As FormWindowState = Nothing, Optional ByVal Location As Point = Nothing, Optional ByVal Size As Size = Nothing, Optional ByVal Modal As Boolean = Nothing)
        _topMost = TopMost
        _hideOthers = HideOthers
        _windowState = WindowState
        _location = Location
        _size = Size
        _modal = Modal
    End Sub
End Class
