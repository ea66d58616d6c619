''' <summary>
''' Stores string parameters in a two-level Scripting.Dictionary, keyed first by group and then by
''' name. add creates a group's inner dictionary on first use and overwrites an existing name, so
''' the last value for a pair wins. value returns an empty string for an unknown pair. Assigning
''' flexString keeps the raw text and loads each of its rows through add.
''' </summary>
Friend Class ApParametre

    Private G_FlexString As String
    Private G_DicGroup As Object


#Region "Constructor/Destructor"

    Private Sub Class_Initialize_Renamed()

        On Error GoTo Class_Initialize_Err

        ' Under the dictionary's default binary comparison, keys are case-sensitive, so "A" and
        ' "a" are distinct groups.
        G_DicGroup = CreateObject("Scripting.Dictionary")

        Exit Sub

Class_Initialize_Err:
        Erreur("Class_Initialize", Err.Number, Err.Description)

    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

#End Region

    Public Function add(ByRef sGroup As String, ByRef sName As String, ByRef sValue As String)

        On Error GoTo add_Error

        If G_DicGroup.Exists(sGroup) Then

            If G_DicGroup.item(sGroup).Exists(sName) Then
                G_DicGroup.item(sGroup).item(sName) = sValue
            Else
                G_DicGroup.item(sGroup).add(sName, sValue)
            End If

        Else
            G_DicGroup.add(sGroup, CreateObject("Scripting.Dictionary"))
            G_DicGroup.item(sGroup).add(sName, sValue)
        End If

        Exit Function

add_Error:
        Erreur("add", Err.Number, Err.Description)

    End Function


    Public Function value(ByRef sGroup As String, ByRef sName As String) As String

        On Error GoTo value_Error

        value = ""
        If G_DicGroup.Exists(sGroup) Then

            If G_DicGroup.item(sGroup).Exists(sName) Then
                value = G_DicGroup.item(sGroup).item(sName)
            End If

        End If

        Exit Function

value_Error:
        Erreur("value", Err.Number, Err.Description)

    End Function


    Public Property flexString() As String

        Get

            On Error GoTo flexString_Get_Error

            flexString = G_FlexString

            Exit Property

flexString_Get_Error:

            Erreur("flexString", Err.Number, Err.Description)


        End Get

        Set(ByVal value As String)

            On Error GoTo flexString_Set_Error

            Dim i As Integer
            Dim tValues() As String
            Dim tLigne() As String

            ' The raw text is saved before parsing, so the getter returns it even if a row fails.
            G_FlexString = value

            tValues = Split(value, G_SEPARATEUR2)

            For i = 0 To UBound(tValues)
                tLigne = Split(tValues(i), G_SEPARATEUR3)

                ' Fields 4, 5 and 8 are the group, name and value: for fields f0 to f8, f8 is
                ' stored under group f4, name f5. A row with fewer than nine fields raises an
                ' error that ends parsing, and rows already added stay in place.
                Me.add(tLigne(4), tLigne(5), tLigne(8))
            Next

            Exit Property

flexString_Set_Error:

            Erreur("flexString", Err.Number, Err.Description)

        End Set

    End Property


End Class
