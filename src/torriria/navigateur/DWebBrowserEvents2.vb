Imports System.Runtime.InteropServices

Namespace torriria.navigateur

    ''' <summary>
    ''' The browser control's COM event interface, reduced to the two events that OpWebBrowser sinks.
    ''' </summary>
    <ComImport(), Guid("34A715A0-6587-11D0-924A-0020AFC7AC4D"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FHidden)>
    Public Interface DWebBrowserEvents2
        ''' <summary>
        ''' Raised before the browser opens a new window; setting cancel to True stops it, and
        ''' ppDisp can return a browser object to host the window.
        ''' </summary>
        <DispId(DISPID.NEWWINDOW2)>
        Sub NewWindow2(<InAttribute(), OutAttribute(), MarshalAs(UnmanagedType.IDispatch)> ByRef ppDisp As Object, <InAttribute(), OutAttribute()> ByRef cancel As Boolean)

        ''' <summary>
        ''' Raised when a navigation fails; statusCode holds the HTTP or system error code, and
        ''' setting cancel to True stops the error page.
        ''' </summary>
        <DispId(DISPID.NAVIGATERROR)>
        Sub NavigateError(<InAttribute(), MarshalAs(UnmanagedType.IDispatch)> ByVal pDisp As Object, <InAttribute()> ByRef URL As Object, <InAttribute()> ByRef frame As Object, <InAttribute()> ByRef statusCode As Object, <InAttribute(), OutAttribute()> ByRef cancel As Boolean)
    End Interface

End Namespace
