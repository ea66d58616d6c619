''' <summary>
''' Calls APIWindows.OnTop with True on the form each time it resizes.
''' </summary>
Friend Class FrmApplication
    Private Sub FrmApplication_Resize(eventSender As System.Object, eventArgs As System.EventArgs) Handles MyBase.Resize
        APIWindows.OnTop(Me, True)
    End Sub
End Class
