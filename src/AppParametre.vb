' Builds a two-level lookup of category, item and value from one delimited string, held in nested
' Scripting.Dictionary objects created when the instance is built. Setting FlexString splits the
' text into rows and columns and passes each row to Add, and GetValue reads entries back. Errors
' are logged with WriteLog rather than raised.
Option Strict Off
Option Explicit On

Friend Class AppParametre

	' **** PROPRIETES ****
	'--- public
	Public Property FlexString As String
		Get
			FlexString = pFlexString
		End Get

		Set(ByVal Value As String)
			On Error GoTo ErrorHandler
			Dim curRows() As String
			Dim curValues() As String
			Dim index As Integer

			pFlexString = Value

			' Rows are split on SEP_ROW and fields on SEP_COL. If a row has fewer than nine
			' fields, the error jumps to the handler and the remaining rows are not loaded.
			curRows = Split(Value, SEP_ROW)
			For index = 0 To UBound(curRows)
				curValues = Split(curRows(index), SEP_COL)
				' Field 4 is the category, field 5 is the item and field 8 is the value.
				Call Add(curValues(4), curValues(5), curValues(8))
			Next

ExitHere:
			Exit Property
ErrorHandler:
			Call WriteLog("AppParametre.FlexString", Err.Number, Err.Description)
			Resume ExitHere
		End Set
	End Property

	Private SEP_ROW As String
	Private SEP_COL As String
	Private pFlexString As String

	Private pDictionary As Object


	' **** PROCEDURES ****
	'--- public
	Public Sub New()
		Call Class_Initialize_Renamed()
	End Sub

	Private Sub Class_Initialize_Renamed()
		On Error GoTo ErrorHandler

		' The separators are set here, so the constructor must run before FlexString is assigned.
		SEP_ROW = CStr(Chr(241))
		SEP_COL = CStr(Chr(240))

		pDictionary = CreateObject("Scripting.Dictionary")

ExitHere:
		Exit Sub
ErrorHandler:
		Call WriteLog("AppParametre.Class_Initialize", Err.Number, Err.Description)
		Resume ExitHere
	End Sub

	Public Sub Add(ByRef category As String, ByRef item As String, ByRef Value As String)
		On Error GoTo ErrorHandler

		' When the same category and item appear again, the later value overwrites the earlier
		' one.
		If pDictionary.Exists(category) Then
			'Si la categorie existe déjà
			If pDictionary.item(category).Exists(item) Then
				' mets à jour la valeur de la clé
				pDictionary.item(category).item(item) = Value
			Else
				' ajoute une item à la categorie
				pDictionary.item(category).Add(item, Value)
			End If
		Else
			' ajoute une categorie
			pDictionary.Add(category, CreateObject("Scripting.Dictionary"))
			pDictionary.item(category).Add(item, Value)
		End If

ExitHere:
		Exit Sub
ErrorHandler:
		Call WriteLog("AppParametre.Add", Err.Number, Err.Description)
		Resume ExitHere
	End Sub

	Public Function GetValue(ByVal category As String, ByVal item As String) As String
		On Error GoTo ErrorHandler
		Dim readValue As String = ""

		If pDictionary.Exists(category) Then
			If pDictionary.item(category).Exists(item) Then
				readValue = pDictionary.item(category).item(item)
			End If
		End If

		' If the category or the item is missing, the result is ""; on an error it is CStr(False).
		Return readValue

ExitHere:
		Exit Function
ErrorHandler:
		Call WriteLog("AppParametre.GetValue", Err.Number, Err.Description)
		GetValue = CStr(False)
		Resume ExitHere
	End Function
End Class
