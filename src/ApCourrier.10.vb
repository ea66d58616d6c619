' Routes document operations to a Writer (UNO) or a Word implementation according to pTypeEditor:
' merge-field substitution, bookmark substitution, sending by mail and reading the saved state. An
' editor type other than the three listed matches no Case, so nothing is done. Most routines
' report failures through Erreur under their own name. The Word bookmark routine instead ignores
' errors step by step. SendMail works with the shared G_DocName and G_TempDirectory: it writes a
' temporary copy, dispatches the mail, closes the document, deletes the copy and clears G_DocName.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility


Imports Microsoft.Office.Interop.Word
Imports Microsoft.Office.Interop

Partial Friend Class ApCourrier
    
    
    
    
    
    
    
    ''' <summary>
    ''' Renames bookmarks in the Word document using equ_v3.SigEquiv. For each bookmark with a
    ''' non-empty NomEquiv, it goes to the bookmark, deletes it and inserts a bookmark with the new
    ''' name at that spot. clserr is never filled here.
    ''' </summary>
    Public Sub WW_SubstituteBookMarks(ByRef equ_v3 As Equivalence_V3, ByRef clserr As ErreurTxt)
        
        Dim SigBkm As String
        Dim CodEqu As String
        Dim i As Short
        
        ' Every failure, such as a failed jump or an unknown key, is skipped silently and the loop
        ' goes on to the next bookmark.
        On Error Resume Next
        
        ' The names are copied before the loop because deleting and inserting bookmarks during the
        ' loop would change the live list.
        G_tBookMarks = VB6.CopyArray(WW_BookMarks())
        
        For i = 0 To UBound(G_tBookMarks)
            
            SigBkm = Trim(G_tBookMarks(i))
            
            If SigBkm <> "" Then
                
                ' The lookup key is the trimmed bookmark name, as are the jump and delete below.
                CodEqu = ""
                ' The reset just above is needed: when Item fails for an unknown name, Resume Next
                ' skips this assignment and CodEqu stays empty, so the bookmark is left alone.
                CodEqu = equ_v3.SigEquiv.Item(SigBkm).NomEquiv
                
                If CodEqu <> "" Then
                    
                    WW_JumpToBookMark(SigBkm)
                    
                    ' The new bookmark is inserted only when the delete reports success, so a
                    ' bookmark that could not be removed is not given a second name.
                    If WW_DeleteBookMark(SigBkm) Then
                        
                        Call WW_InsertBookMark(CodEqu)
                        
                    End If
                    
                End If
                
            End If
            
        Next i
        
    End Sub
    Public Function SubstituteMergeFieldsDocument(ByRef codemodele As String, ByRef cat_v3 As Catal_V3, ByRef equ_v3 As Equivalence_V3, ByRef clserr As ErreurTxt)
        
        On Error GoTo errgraveerreur
        
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Writer
                Call OO_SubstituteMergeFieldsDocument(codemodele, cat_v3, equ_v3, clserr)
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                Call WW_SubstituteMergeFieldsDocument(codemodele, cat_v3, equ_v3, clserr)
        End Select
        
        Exit Function
        
errgraveerreur: 
        Call Erreur("SubstituteMergeFieldsDocument", Err.Number, Err.Description)
    End Function
    Private Function OO_SubstituteMergeFieldsDocument(ByRef codemodele As String, ByRef cat_v3 As Catal_V3, ByRef equ_v3 As Equivalence_V3, ByRef clserr As ErreurTxt)
        
        Dim i As Integer
        
        On Error GoTo errfunction
        
        Dim vMergeFieldsObject() As Object
        ' Indexing here starts at 0. If the copied array is empty, UBound is -1 and the loop does
        ' not run.
        vMergeFieldsObject = VB6.CopyArray(OO_DatabaseFieldsObject)
        
        For i = 0 To UBound(vMergeFieldsObject)
            ' An error on one field jumps to errfunction, so later fields are not substituted.
            Call OO_SubstituteMergeField(vMergeFieldsObject(i), codemodele, cat_v3, equ_v3, clserr)
        Next i
        
        Exit Function
        
        
errfunction: 
        Call Erreur("OO_SubstituteMergeFieldsDocument", Err.Number, Err.Description)
    End Function
    Private Function WW_SubstituteMergeFieldsDocument(ByRef codemodele As String, ByRef cat_v3 As Catal_V3, ByRef equ_v3 As Equivalence_V3, ByRef clserr As ErreurTxt)
        
        Dim i As Short
        
        On Error GoTo errfunction
        
        Dim vMergeFieldsObject() As Object
        
        vMergeFieldsObject = VB6.CopyArray(WW_MergeFieldsObject)
        
        ' Indexing here starts at 1, so element 0 of the copied array is not passed on.
        For i = 1 To UBound(vMergeFieldsObject)
            
            WW_SubstituteMergeField(vMergeFieldsObject(i), codemodele, cat_v3, equ_v3, clserr)
            
        Next i
        
        Exit Function
        
        
errfunction: 
        Call Erreur("WW_SubstituteMergeFieldsDocument", Err.Number, Err.Description)
    End Function
    Public Function SubstituteBookMarks(ByRef equ_v3 As Equivalence_V3, ByRef clserr As ErreurTxt)
        
            On Error GoTo errgrave
            
            
            Select Case pTypeEditor
                Case AP_TypeEditor.AP_Writer
                    Call OO_SubstituteBookMarks(equ_v3, clserr)
                Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                    Call WW_SubstituteBookMarks(equ_v3, clserr)
            End Select
            
            Exit Function
            
errgrave: 
            Call Erreur("SubstituteBookMarks", Err.Number, Err.Description)
    End Function
    
    
    Public Function SendMail(Optional ByRef mailRecipient As String = "", Optional ByRef mailObject As String = "") As Object
        
        Dim fileName As String
        
        On Error GoTo errSendMail
        
        ' The temporary copy is made only when G_DocName is set. Its full path is G_TempDirectory,
        ' a backslash, then G_DocName.
        If G_DocName <> "" Then
            fileName = G_TempDirectory & "\" & G_DocName
            Call SaveDocumentTemplate(fileName)
        End If
        
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Writer
                Call OO_SendMail(mailRecipient, mailObject)
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                Call WW_SendMail(mailRecipient, mailObject)
        End Select
        
        ' The document is closed even if the mail dispatch raised an error inside OO_SendMail or
        ' WW_SendMail, because those routines handle their own errors.
        Call CloseDocument(False)
        
        If G_DocName <> "" Then
            ' If an earlier step fails, control goes to errSendMail, so the file is not deleted
            ' and G_DocName is not cleared.
            Kill(G_TempDirectory & "\" & G_DocName)
        End If
        G_DocName = ""
        
        Exit Function
        
errSendMail: 
        Call Erreur("sendMail", Err.Number, Err.Description)
    End Function
    
    Public Function WW_SendMail(Optional ByRef mailRecipient As String = "", Optional ByRef mailObject As String = "", Optional ByRef DocName As String = "") As Object
        
        On Error GoTo errSendMail
        
        If DocName <> "" Then
            
        End If
        
        WW_Document.SendMail()
        
        Exit Function
        
errSendMail: 
        Call Erreur("WW_SendMail", Err.Number, Err.Description)
    End Function
    Public Function OO_SendMail(Optional ByRef mailRecipient As String = "", Optional ByRef mailObject As String = "") As Object
        
        Dim oDispatcher As Object
        ' args starts with one slot and grows only when both values are set. With both values it
        ' holds Recipient then Subject; with only a subject, Subject sits in slot 0.
        Dim args(0) As Object
        
        On Error GoTo errSendMail
        
        ' Example: with an empty recipient and subject "Offer", args keeps its single slot and
        ' Subject fills slot 0 at the assignment below.
        If mailRecipient <> "" Then
            args(UBound(args)) = OO_MakePropertyValue("Recipient", mailRecipient, OO_ServiceManager)
            If mailObject <> "" Then ReDim Preserve args(UBound(args) + 1)
        ElseIf mailObject = "" Then
            ' With neither value set, args becomes an empty array, so the dispatch receives no
            ' properties.
            ReDim args(-1)
        End If
        
        If mailObject <> "" Then
            
            args(UBound(args)) = OO_MakePropertyValue("Subject", mailObject, OO_ServiceManager)
            
        End If
        
        oDispatcher = OO_CreateUnoService("com.sun.star.frame.DispatchHelper")
        ' The SendMail command runs on the document's frame with an empty target frame name and
        ' search flags set to 0.
        oDispatcher.executeDispatch(OO_DocFrame, ".uno:SendMail", "", 0, args)
        
        Exit Function
        
errSendMail: 
        Call Erreur("OO_SendMail", Err.Number, Err.Description)
    End Function
    
    ''' <summary>
    ''' Returns False, the Boolean default, when pTypeEditor matches neither case.
    ''' </summary>
    Public Function Saved() As Boolean
        
        On Error GoTo errSaved
        
        Select Case pTypeEditor
            Case AP_TypeEditor.AP_Writer
                Saved = OO_Saved
            Case AP_TypeEditor.AP_Word97, AP_TypeEditor.AP_Word2000
                Saved = WW_Saved
        End Select
        
        Exit Function
        
errSaved: 
        Call Erreur("Saved", Err.Number, Err.Description)
    End Function
    
    Private Function OO_Saved() As Boolean
        
        On Error GoTo errOO_Saved
        
        ' IsModified is inverted, so an unmodified document counts as saved.
        OO_Saved = Not OO_Document.IsModified
        
        Exit Function
        
errOO_Saved: 
        ' If the state cannot be read, for example when OO_Document is not available, the document
        ' is reported as saved.
        OO_Saved = True
    End Function
    
    Private Function WW_Saved() As Boolean
        
        On Error GoTo errWW_Saved
        
        ' This reads the state of WW_Document, whichever document Word has active.
        WW_Saved = WW_Document.Saved
        
        Exit Function
        
errWW_Saved: 
        ' As in OO_Saved, a failed read is reported as saved.
        WW_Saved = True
    End Function
End Class
