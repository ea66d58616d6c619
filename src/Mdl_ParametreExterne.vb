Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.PowerPacks
Imports System.Math
Module Mdl_ParametreExterne
	
    ''' <summary>
    ''' Stores tParam(0) as flexString and rereads settings through ReadInit. Only DDE modes 2 and 6
    ''' then run DDE initialisation. The Flex reply carries just the procedure name and is also sent
    ''' when tParam(0) is Nothing.
    ''' </summary>
    Function DDC_Parametres(ByRef tParam() As Object, ByRef oFlex As AxShockwaveFlashObjects.AxShockwaveFlash) As Object
        On Error GoTo DDC_Parametres_Error
        '
        Const PROCEDURE As String = "DDC_Parametres"
        Dim mode As String
        Dim aXMLParam(2) As String
        '
        Call initXMLParam(aXMLParam)
        aXMLParam(0) = "DDC_Parametres"
        aXMLParam(1) = ""
        aXMLParam(2) = ""
        '
        If Not IsNothing(tParam(0)) Then
            '
            G_ApParametre.flexString = CStr(tParam(0))
            '
            Call ReadInit()
            '
            mode = G_DdeMode
            ' Modes 0, 1, 4 and any other value need no extra step here.
            Select Case mode
                Case 0, 1
                Case 2, 6 'GRISYS
                    DDE_Initialisation(mainApp, mainApp.DdeGet)
                Case 4
            End Select
            '
        End If
        '
        Call oFlex.SetReturnValue(sSetReturnValueXML(aXMLParam))
        Exit Function
        '
DDC_Parametres_Error:
        '
        Call Erreur(PROCEDURE & "_Error", Err.Number, Err.Description)
        '
    End Function
	
End Module
