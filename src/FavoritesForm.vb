' Lets the user view and edit the favorites stored in the registry, using a grid with one row per
' favorite. The constructor loads the favorites into `registryFavorites` and the grid. The cell
' event handlers validate edits by setting `ErrorText`, and keep at most one row checked as the
' default. On save, the grid is compared with `registryFavorites` by name to find deleted, added
' and modified favorites, which are written before the default name. `registryFavorites` is the
' reference snapshot for those comparisons, so it is read once and never reloaded while the form
' is open.
Imports FavoriUtil.FavoriUtil

Public Class FavoritesForm

    ''' <summary>
    ''' Favorites as read from the registry when the form opened; every save-time comparison treats
    ''' this list as the previous state.
    ''' </summary>
    Dim registryFavorites As New List(Of Favori)
    Const COL_DEFAUT = "ParDefautColumn"
    Const COL_TYPE = "TypeAppliColumn"
    Const COL_SOUSTYPE = "SousTypeColumn"
    Const COL_NOM = "NomColumn"
    Const COL_ADRESSE = "AdresseColumn"


    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        DirectCast(DataGridView1.Columns(COL_TYPE), DataGridViewComboBoxColumn).DataSource = PrisaliaMainForm.typesApplication
        DirectCast(DataGridView1.Columns(COL_TYPE), DataGridViewComboBoxColumn).DisplayMember = "Nom"
        DirectCast(DataGridView1.Columns(COL_TYPE), DataGridViewComboBoxColumn).ValueMember = "Nom"
        DirectCast(DataGridView1.Columns(COL_TYPE), DataGridViewComboBoxColumn).DataPropertyName = "Nom"

        DirectCast(DataGridView1.Columns(COL_SOUSTYPE), DataGridViewComboBoxColumn).DataSource = PrisaliaMainForm.sousTypesApplication
        DirectCast(DataGridView1.Columns(COL_SOUSTYPE), DataGridViewComboBoxColumn).DisplayMember = "Nom"
        DirectCast(DataGridView1.Columns(COL_SOUSTYPE), DataGridViewComboBoxColumn).ValueMember = "Nom"
        DirectCast(DataGridView1.Columns(COL_SOUSTYPE), DataGridViewComboBoxColumn).DataPropertyName = "Nom"

        registryFavorites = FavoriUtil.LireFavorisRegistre

        ' Liste des favoris
        Dim newRow As Integer
        Dim DEFAULT_FAV As String = FavoriUtil.lireFavoriParDefautRegistre()
        For Each fav In registryFavorites
            ' ################# CITRIX Portail 'SPECIAL' #################
            If fav.SousTypeAppli.Equals("Citrix") Then
                fav.SousTypeAppli = SOUSTYPE_PORTAIL
            End If
            ' ############################################################
            newRow = DataGridView1.Rows.Add(0, fav.Nom, fav.TypeAppli, fav.SousTypeAppli, fav.Adresse)
            If fav.Nom = DEFAULT_FAV Then
                Me.DataGridView1.Rows(newRow).Cells(COL_DEFAUT).Value = True
            End If
        Next

        ' When `FavoriUtil.HKLM` is set, only the default checkbox stays editable, and rows can be
        ' neither added nor deleted.
        If FavoriUtil.HKLM Then
            DirectCast(DataGridView1.Columns(COL_NOM), DataGridViewTextBoxColumn).ReadOnly = True
            DirectCast(DataGridView1.Columns(COL_TYPE), DataGridViewComboBoxColumn).ReadOnly = True
            DirectCast(DataGridView1.Columns(COL_SOUSTYPE), DataGridViewComboBoxColumn).ReadOnly = True
            DirectCast(DataGridView1.Columns(COL_ADRESSE), DataGridViewTextBoxColumn).ReadOnly = True
            AjouterButton.Enabled = False
            SupprimerButton.Enabled = False
        End If

    End Sub

    Private Sub EnregistrerButton_Click(sender As Object, e As EventArgs) Handles EnregistrerButton.Click
        ' Despite its name, True here means no cell carries error text; any non-empty `ErrorText`
        ' sets it to False and blocks the save.
        Dim errors As Boolean = True

        For Each row As DataGridViewRow In DataGridView1.Rows
            For Each col As DataGridViewColumn In DataGridView1.Columns
                If Not DataGridView1.Rows(row.Index).Cells(col.Index).ErrorText.Equals("") Then
                    errors = False
                    Exit For
                End If
            Next
        Next

        If errors Then

            ' Rows are matched to favorites by name only. A renamed row therefore shows up as a
            ' deletion of the old name plus an addition of the new one. For example, renaming
            ' "Web" to "Intranet" deletes "Web" and adds "Intranet".
            Dim gridFavoritesRows = DataGridView1.Rows

            ' Supprimer les favoris
            deleteFavoritesFromRegistry(deletedFavorites(gridFavoritesRows))
            ' Enregistrer les nouveaux favoris
            addFavoritesToRegistry(addedFavorites(gridFavoritesRows))
            ' Mise à jour des favoris dans la base de registre
            Dim favoritesToUpdate As List(Of Favori) = modifiedFavorites(gridFavoritesRows)
            updateFavoritesToRegistry(favoritesToUpdate)
            ' Enregistrer le favori par défaut
            addDefaultFavoriteToRegistry(defaultFavorite(gridFavoritesRows))
            Me.Close()
        Else
            MessageBox.Show("Veuillez corriger les saisies erronées.", "Prisalia", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If


    End Sub


    ''' <summary>
    ''' Returns a new `Favori` for each grid row whose name is not in `registryFavorites`; rows with
    ''' an empty name are skipped.
    ''' </summary>
    Private Function addedFavorites(gridFavorites As DataGridViewRowCollection) As List(Of Favori)
        Dim addedFavorite As New List(Of Favori)

        For Each row In gridFavorites
            Dim isFound As Boolean = False
            For Each favorite In registryFavorites
                If favorite.Nom = row.Cells(COL_NOM).value Then
                    isFound = True
                    Exit For
                End If
            Next
            If Not isFound And (row.Cells(COL_NOM).value <> "") Then
                addedFavorite.Add(New Favori With {.TypeAppli = row.Cells(COL_TYPE).value,
                                   .SousTypeAppli = row.Cells(COL_SOUSTYPE).value, .Nom = row.Cells(COL_NOM).value, .Adresse = row.Cells(COL_ADRESSE).value})
            End If
        Next
        Return addedFavorite
    End Function

    ''' <summary>
    ''' Returns the registry favorites whose name no longer appears in any grid row, such as rows
    ''' removed with the delete button or rows that were renamed.
    ''' </summary>
    Private Function deletedFavorites(gridFavorites As DataGridViewRowCollection) As List(Of Favori)
        Dim favoritesToDelete As New List(Of Favori)

        For Each favorite In registryFavorites
            Dim isFound As Boolean = False
            For Each row In gridFavorites
                If favorite.Nom = row.Cells(COL_NOM).value Then
                    isFound = True
                    Exit For
                End If
            Next
            If Not isFound Then
                favoritesToDelete.Add(favorite)
            End If
        Next

        Return favoritesToDelete
    End Function

    ''' <summary>
    ''' For each registry favorite, the first row with the same name is checked. If its type,
    ''' subtype or address differs, a new `Favori` is built from that row's values.
    ''' </summary>
    Private Function modifiedFavorites(gridFavorites As DataGridViewRowCollection) As List(Of Favori)
        Dim changedFavorites As New List(Of Favori)

        For Each favorite In registryFavorites
            For Each row In gridFavorites
                If favorite.Nom = row.Cells(COL_NOM).value And _
                (favorite.TypeAppli <> row.Cells(COL_TYPE).value Or
                 favorite.SousTypeAppli <> row.Cells(COL_SOUSTYPE).value Or
                 favorite.Adresse <> row.Cells(COL_ADRESSE).value) Then
                    changedFavorites.Add(New Favori With {.TypeAppli = row.Cells(COL_TYPE).value,
                                       .SousTypeAppli = row.Cells(COL_SOUSTYPE).value, .Nom = row.Cells(COL_NOM).value, .Adresse = row.Cells(COL_ADRESSE).value})
                    Exit For
                End If
            Next
        Next

        Return changedFavorites
    End Function


    ''' <summary>
    ''' Returns the name in the first row whose default checkbox is True, or "" when no row is
    ''' checked.
    ''' </summary>
    Private Function defaultFavorite(gridFavorites As DataGridViewRowCollection) As String
        Dim defaultFavoriteName As String = ""
        For Each row In gridFavorites
            If row.Cells(COL_DEFAUT).value = True Then
                defaultFavoriteName = row.Cells(COL_NOM).value.ToString
                Exit For
            End If
        Next
        Return defaultFavoriteName
    End Function

    ''' <summary>
    ''' Modified favorites are written with the same routine as new ones, so that routine must
    ''' overwrite an existing entry with the same name.
    ''' </summary>
    Private Sub updateFavoritesToRegistry(favoritesToUpdate As List(Of Favori))
        addFavoritesToRegistry(favoritesToUpdate)
    End Sub

    ' Custom event handler to immediately handle the CurrentCellDirtyStateChanged event
    ' and push the update to the underlying data source immediately
    Private Sub DataGridView1_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles DataGridView1.CurrentCellDirtyStateChanged
        ' A checkbox edit is normally committed only when the cell loses focus. Committing it here
        ' makes `CellValueChanged` run at once, so other rows are unchecked as soon as the user
        ' clicks. The commit is skipped while the row's name cell holds nothing.
        If ((DataGridView1.Columns(DataGridView1.CurrentCell.ColumnIndex).Name = COL_DEFAUT) And
                DataGridView1.IsCurrentCellDirty And
                (DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(COL_NOM).value IsNot Nothing)) Then

            DataGridView1.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    Private Sub DataGridView1_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellValueChanged

        If (e.RowIndex <> -1) Then
            ' The changed cell's error is cleared first, and the checks below set it again if the
            ' new value is still invalid.
            DataGridView1.Rows(e.RowIndex).Cells(e.ColumnIndex).ErrorText = ""
        End If
        Dim value As String

        ' Checking one default box unchecks every other row, which keeps at most one default.
        ' Unchecking a box leaves the other rows as they are.
        If ((e.RowIndex <> -1) And
            (DataGridView1.Columns(e.ColumnIndex).Name = COL_DEFAUT) AndAlso DataGridView1.Rows(e.RowIndex).Cells(COL_DEFAUT).value = True) Then
            ' Supprimer le fav. par défaut pour les autres lignes
            For row = 0 To DataGridView1.Rows.Count - 1
                If row <> e.RowIndex Then
                    DataGridView1.Rows(row).Cells(COL_DEFAUT).value = False
                End If
            Next
        End If

        ' Vérification que le nom de favori n'est pas vide et n'existe pas déjà
        If ((e.RowIndex <> -1) And (DataGridView1.Columns(e.ColumnIndex).Name = COL_NOM)) Then
            If DataGridView1.Rows(e.RowIndex).Cells(COL_NOM).value Is Nothing Then
                value = ""
            Else
                value = DataGridView1.Rows(e.RowIndex).Cells(COL_NOM).value.ToString.Trim
            End If
            If value.Equals("") Then
                DataGridView1.Rows(e.RowIndex).Cells(COL_NOM).ErrorText = "Veuillez saisir un nom"
            ElseIf nomEnDouble(e.RowIndex) Then
                DataGridView1.Rows(e.RowIndex).Cells(COL_NOM).ErrorText = "Ce nom existe déjà"
            End If
            ' Les autres lignes marquées en double sont revérifiées après ce changement de nom
            For row = 0 To DataGridView1.Rows.Count - 1
                If row <> e.RowIndex AndAlso DataGridView1.Rows(row).Cells(COL_NOM).ErrorText = "Ce nom existe déjà" AndAlso Not nomEnDouble(row) Then
                    DataGridView1.Rows(row).Cells(COL_NOM).ErrorText = ""
                End If
            Next
        End If

        ' Vérification que l'Adresse n'est pas vide
        If ((e.RowIndex <> -1) And (DataGridView1.Columns(e.ColumnIndex).Name = COL_ADRESSE)) Then
            If DataGridView1.Rows(e.RowIndex).Cells(COL_ADRESSE).value Is Nothing Then
                value = ""
            Else
                value = DataGridView1.Rows(e.RowIndex).Cells(COL_ADRESSE).value.ToString.Trim
            End If
            ' An address made only of blanks counts as empty, like a missing value.
            If value.Trim.Equals("") Then DataGridView1.Rows(e.RowIndex).Cells(COL_ADRESSE).ErrorText = "Veuillez saisir une adresse"

        End If

    End Sub

    ' Whether another row, the new row aside, holds the same name; names are compared ignoring
    ' case under the current culture.
    Private Function nomEnDouble(rowIndex As Integer) As Boolean
        Dim nom = DataGridView1.Rows(rowIndex).Cells(COL_NOM).Value
        ' A row with no name never counts as a duplicate.
        If nom Is Nothing Then Return False
        For row = 0 To DataGridView1.Rows.Count - 1
            If row <> rowIndex AndAlso Not DataGridView1.Rows(row).IsNewRow AndAlso DataGridView1.Rows(row).Cells(COL_NOM).Value IsNot Nothing AndAlso
                DataGridView1.Rows(row).Cells(COL_NOM).Value.ToString.Equals(nom.ToString, StringComparison.CurrentCultureIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub AjouterButton_Click(sender As Object, e As EventArgs) Handles AjouterButton.Click
        ' The new row starts with error texts on the name, type and address cells, so saving is
        ' refused until the user edits these cells. The subtype is not flagged.
        Dim rowIndice As Integer = DataGridView1.Rows.Add()
        DataGridView1.Rows(rowIndice).Cells(COL_NOM).ErrorText = "Veuillez saisir un nom"
        DataGridView1.Rows(rowIndice).Cells(COL_TYPE).ErrorText = "Veuillez sélectionner un type d'application"
        DataGridView1.Rows(rowIndice).Cells(COL_ADRESSE).ErrorText = "Veuillez saisir une adresse"
        ' Focus goes to the name cell of the last grid row, and editing starts without selecting
        ' its contents.
        DataGridView1.CurrentCell = DataGridView1.Rows(DataGridView1.Rows.Count - 1).Cells(COL_NOM)
        DataGridView1.BeginEdit(False)

    End Sub

    Private Sub AnnulerButton_Click(sender As Object, e As EventArgs) Handles AnnulerButton.Click
        ' Closes the form without writing anything; all grid changes are discarded.
        Me.Close()
    End Sub

    Private Sub SupprimerButton_Click(sender As Object, e As EventArgs) Handles SupprimerButton.Click
        ' Rows are removed only from the grid. The registry entries are deleted on save, when
        ' `deletedFavorites` no longer finds their names.
        If DataGridView1.SelectedRows.Count > 0 Then
            For Each row As DataGridViewRow In DataGridView1.SelectedRows
                DataGridView1.Rows.Remove(row)
            Next
        Else
            MessageBox.Show("Veuillez sélectionner un favori.", "Prisalia", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

End Class
