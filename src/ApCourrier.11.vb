Partial Friend Class ApCourrier

    ''' <summary>
    ''' Scans every cell of every table in the active Word document for markers that start with
    ''' VISUAPPIA and fills the five parallel arrays with one entry per marker found; the arrays are
    ''' left unchanged when nothing matches.
    ''' </summary>
    Function WW_trouverFusionObject(ByRef sName() As String, ByRef sIdImage() As String, ByRef dWidth() As String, ByRef dHeight() As String, ByRef dScale() As String, Optional ByRef extensionImage As String = ".bmp") As Boolean
        'trouver les objet image
        On Error GoTo Err_WW_trouverMarqueSommaire
        ' This replaces the handler above, so a failing step is skipped and the scan carries on.
        On Error Resume Next

        Dim oTable As Object
        Dim sW As String, iR As Short
        Dim i As Integer

        Dim sPathTemp As String, j As Object
        Dim dwShapeWidth As Object, dwShapeHeight As Double
        sPathTemp = Environ$("TEMP")
        If Right(sPathTemp, 1) <> "\" Then
            sPathTemp = sPathTemp & "\"
        End If
        i = 0

        ' The index i runs across all tables, so entries from later tables follow those of earlier
        ' ones.
        For Each oTable In WW_ActiveWord().ActiveDocument.Tables
            For j = 1 To oTable.Columns.Count
                For iR = 1 To oTable.Rows.Count
                    oTable.Cell(iR, j).Select()
                    ' Cell text carries paragraph marks, tabs and the end-of-cell character, which
                    ' are stripped so the marker can be compared.
                    sW = Trim(WW_ActiveWord().Selection.Text)
                    sW = Replace(sW, vbCr, "")
                    sW = Replace(sW, vbLf, "")
                    sW = Replace(sW, Chr(9), "")
                    sW = Replace(sW, Chr(7), "")
                    ' Cells already renamed to VISUAPPIAFUSION are excluded, which keeps a second
                    ' run from collecting them again.
                    If (InStr(sW, "VISUAPPIA") = 1) And (InStr(sW, "VISUAPPIAFUSION") = 0) Then
                        ReDim Preserve dWidth(0 To i)
                        ReDim Preserve dHeight(0 To i)
                        ReDim Preserve dScale(0 To i)
                        ReDim Preserve sName(0 To i)
                        ReDim Preserve sIdImage(0 To i)
                        ' For example, VISUAPPIA/50 becomes VISUAPPIA_50.bmp in the temp folder,
                        ' with 50 as its scale.
                        sName(i) = sPathTemp & Replace(sW, "/", "_") & extensionImage
                        sIdImage(i) = "fusion_" & i
                        dwShapeWidth = WW_ActiveWord().Selection.cells(1).Width
                        dwShapeHeight = WW_ActiveWord().Selection.cells(1).Height
                        ' Renaming the marker in the document records it as handled.
                        WW_ActiveWord().Selection.Text = Replace(WW_ActiveWord().Selection.Text, "VISUAPPIA", "VISUAPPIAFUSION")
                        ' Old image and .err files of the same name are deleted first.
                        If Dir$(sName(i) & ".err") <> "" Then
                            Kill(sName(i) & ".err")
                        End If
                        If Dir$(sName(i)) <> "" Then
                            Kill(sName(i))
                        End If
                        If Printer Is Nothing Then Printer = New Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6.Printer
                        ' Converts the cell size from points (2) to millimetres (6).
                        dWidth(i) = CStr(Printer.ScaleX(CType(dwShapeWidth, Single), 2, 6))
                        dHeight(i) = CStr(Printer.ScaleY(dwShapeHeight, 2, 6))
                        If InStr(1, sW, "/") Then
                            dScale(i) = Split(sW, "/")(1)
                        Else
                            ' With no slash the scale is stored as "0".
                            dScale(i) = 0
                        End If

                        i = i + 1
                    End If
                Next
            Next
        Next

        Return (i > 0)
Err_WW_trouverMarqueSommaire:

    End Function
End Class
