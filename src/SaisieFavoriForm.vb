' Handles the favourite-entry dialog: Ignorer closes it, and Valider checks and registers the
' typed address. The address is first probed with an HTTP request, retried once without a trailing
' slash, and switched to https when the response came from an https address. It is then
' classified. A product name from FavoriUtil at its end yields the three TYPE_OPERIS* favourites,
' plus Oxalis or Tulipe when found in the remaining base. A last segment starting with TYPE_OXALIS
' or TYPE_TULIPE yields that favourite plus three product addresses built under it. The list is
' written through FavoriUtil.addFavoritesToRegistry and the dialog closes; an empty list or any
' exception shows an error and keeps it open.
Imports System.Net
Public Class SaisieFavoriForm

    Private Sub IgnorerButton_Click(sender As System.Object, e As System.EventArgs) Handles IgnorerButton.Click
        ' Closes the dialog without probing or saving anything.
        Me.Close()

    End Sub

    Private Sub ValiderButton_Click(sender As System.Object, e As System.EventArgs) Handles ValiderButton.Click

        Dim req As System.Net.WebRequest
        Dim appliAsAddress As Boolean

        Try
            Dim appliAddress As String = TxtUrl.Text
            ' A trailing backslash is dropped before the probe; a trailing slash is kept for now
            ' and removed only if the probe fails.
            If appliAddress.EndsWith("\") Then
                appliAddress = appliAddress.Substring(0, appliAddress.Length - 1)
            End If

            Try
                'Test de l'adresse
                req = System.Net.WebRequest.Create(New System.Uri(appliAddress))
                ' When the request has a proxy, it is replaced by the system proxy carrying the
                ' current user's default credentials.
                If (req.Proxy IsNot Nothing) Then
                    Dim prox As System.Net.IWebProxy
                    prox = System.Net.WebRequest.GetSystemWebProxy
                    prox.Credentials = System.Net.CredentialCache.DefaultCredentials
                    req.Proxy = prox
                End If
                ' GetResponse throws for a failing HTTP status or an unreachable host, and the
                ' cast throws for a non-HTTP address such as file:, all landing in the catch
                ' below.
                Dim response As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                If response.ResponseUri.Scheme.Equals("https") Then
                    appliAddress = appliAddress.Replace("http:", "https:")
                End If
                response.Close()
            Catch ex As Exception
                ' A failed probe is retried once without the trailing slash. That retry has no
                ' catch of its own, so a second failure shows the "ne répond pas" message. Without
                ' a trailing slash, the failure is passed on to the outer catch, which shows the
                ' same message.
                If appliAddress.EndsWith("/") Then
                    appliAddress = appliAddress.Substring(0, appliAddress.Length - 1)
                    ' Set only on this path; it triggers the second probe below.
                    appliAsAddress = True
                Else
                    Throw
                End If
            End Try

            If appliAsAddress Then
                'Test de l'adresse
                req = System.Net.WebRequest.Create(New System.Uri(appliAddress))
                If (req.Proxy IsNot Nothing) Then
                    Dim prox As System.Net.IWebProxy
                    prox = System.Net.WebRequest.GetSystemWebProxy
                    prox.Credentials = System.Net.CredentialCache.DefaultCredentials
                    req.Proxy = prox
                End If
                Dim response As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                ' The second probe applies the same https check, so a redirect seen only on the
                ' slash-less address still upgrades it.
                If response.ResponseUri.Scheme.Equals("https") Then
                    appliAddress = appliAddress.Replace("http:", "https:")
                End If
                response.Close()

            End If

            ' Each Favori carries SOUSTYPE_AUCUN and uses its type constant as both TypeAppli and
            ' Nom.
            Dim listeFavoris As New List(Of FavoriUtil.Favori)

            ' tmpUrl, without a trailing slash, is used only to classify the address; appliAddress
            ' keeps what the favourites will store.
            Dim tmpUrl As String = appliAddress
            If (tmpUrl.EndsWith("/")) Then
                tmpUrl = tmpUrl.Substring(0, tmpUrl.Length - 1)
            End If

            ' The typed address ends with one of the three TYPE_TORRIRIA* names. The other two
            ' addresses are made by replacing every occurrence of that name in the typed address.
            If (tmpUrl.EndsWith(FavoriUtil.TYPE_OPERISADMIN) Or tmpUrl.EndsWith(FavoriUtil.TYPE_OPERISOFFICE) Or tmpUrl.EndsWith(FavoriUtil.TYPE_OPERISREQUEST)) Then
                'Ajout des favoris Torriria
                If (tmpUrl.EndsWith(FavoriUtil.TYPE_OPERISADMIN)) Then
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                                    .TypeAppli = FavoriUtil.TYPE_OPERISADMIN, _
                                    .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                                    .Nom = FavoriUtil.TYPE_OPERISADMIN, _
                                    .Adresse = appliAddress})
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                                    .TypeAppli = FavoriUtil.TYPE_OPERISOFFICE, _
                                    .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                                    .Nom = FavoriUtil.TYPE_OPERISOFFICE, _
                                    .Adresse = appliAddress.Replace(FavoriUtil.TYPE_OPERISADMIN, FavoriUtil.TYPE_OPERISOFFICE)})
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                                    .TypeAppli = FavoriUtil.TYPE_OPERISREQUEST, _
                                    .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                                    .Nom = FavoriUtil.TYPE_OPERISREQUEST, _
                                    .Adresse = appliAddress.Replace(FavoriUtil.TYPE_OPERISADMIN, FavoriUtil.TYPE_OPERISREQUEST)})

                    ' addDefaultFavoriteToRegistry receives the type that was typed; the other two
                    ' types are only added to the list.
                    FavoriUtil.addDefaultFavoriteToRegistry(FavoriUtil.TYPE_OPERISADMIN)

                    ' Removing '/' plus the product name leaves the base address tested for Oxalis
                    ' or Tulipe below; when the probe succeeded with a slash after the name, that
                    ' slash remains after the base.
                    appliAddress = appliAddress.Replace("/" + FavoriUtil.TYPE_OPERISADMIN, "")
                ElseIf (tmpUrl.EndsWith(FavoriUtil.TYPE_OPERISOFFICE)) Then
                    ' Same pattern as the admin branch, with the office address kept as typed and
                    ' the other two derived from it.
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                                    .TypeAppli = FavoriUtil.TYPE_OPERISOFFICE, _
                                    .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                                    .Nom = FavoriUtil.TYPE_OPERISOFFICE, _
                                    .Adresse = appliAddress})
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                                    .TypeAppli = FavoriUtil.TYPE_OPERISADMIN, _
                                    .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                                    .Nom = FavoriUtil.TYPE_OPERISADMIN, _
                                    .Adresse = appliAddress.Replace(FavoriUtil.TYPE_OPERISOFFICE, FavoriUtil.TYPE_OPERISADMIN)})
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                                    .TypeAppli = FavoriUtil.TYPE_OPERISREQUEST, _
                                    .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                                    .Nom = FavoriUtil.TYPE_OPERISREQUEST, _
                                    .Adresse = appliAddress.Replace(FavoriUtil.TYPE_OPERISOFFICE, FavoriUtil.TYPE_OPERISREQUEST)})
                    FavoriUtil.addDefaultFavoriteToRegistry(FavoriUtil.TYPE_OPERISOFFICE)
                    ' As in the admin branch, the base address loses '/' plus the office name
                    ' before the Oxalis or Tulipe test.
                    appliAddress = appliAddress.Replace("/" + FavoriUtil.TYPE_OPERISOFFICE, "")
                ElseIf (tmpUrl.EndsWith(FavoriUtil.TYPE_OPERISREQUEST)) Then
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                                    .TypeAppli = FavoriUtil.TYPE_OPERISREQUEST, _
                                    .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                                    .Nom = FavoriUtil.TYPE_OPERISREQUEST, _
                                    .Adresse = appliAddress})
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                                    .TypeAppli = FavoriUtil.TYPE_OPERISADMIN, _
                                    .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                                    .Nom = FavoriUtil.TYPE_OPERISADMIN, _
                                    .Adresse = appliAddress.Replace(FavoriUtil.TYPE_OPERISREQUEST, FavoriUtil.TYPE_OPERISADMIN)})
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                                    .TypeAppli = FavoriUtil.TYPE_OPERISOFFICE, _
                                    .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                                    .Nom = FavoriUtil.TYPE_OPERISOFFICE, _
                                    .Adresse = appliAddress.Replace(FavoriUtil.TYPE_OPERISREQUEST, FavoriUtil.TYPE_OPERISOFFICE)})
                    FavoriUtil.addDefaultFavoriteToRegistry(FavoriUtil.TYPE_OPERISREQUEST)
                    appliAddress = appliAddress.Replace("/" + FavoriUtil.TYPE_OPERISREQUEST, "")
                End If

                ' Oxalis is tested before Tulipe, so a base containing both gives only an Oxalis
                ' favourite; neither is passed to addDefaultFavoriteToRegistry here, and a base
                ' with neither still leaves the three product favourites.
                If (appliAddress.IndexOf(FavoriUtil.TYPE_OXALIS) <> -1) Then
                    'Si l'adresse de l'application permet d'identifier Oxalis
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                        .TypeAppli = FavoriUtil.TYPE_OXALIS, _
                        .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                        .Nom = FavoriUtil.TYPE_OXALIS, _
                        .Adresse = appliAddress})
                ElseIf (appliAddress.IndexOf(FavoriUtil.TYPE_TULIPE) <> -1) Then
                    'Même chose pour Tulipe
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                        .TypeAppli = FavoriUtil.TYPE_TULIPE, _
                        .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                        .Nom = FavoriUtil.TYPE_TULIPE, _
                        .Adresse = appliAddress})
                End If

            Else
                ' Only the last path segment is tested, with StartsWith, so extra characters after
                ' the name are accepted; Oxalis is tested before Tulipe.
                Dim splittedName As String() = tmpUrl.Split("/")

                If splittedName(splittedName.Length - 1).StartsWith(FavoriUtil.TYPE_OXALIS) Then
                    'L'adresse permet d'identifier Oxalis
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                                    .TypeAppli = FavoriUtil.TYPE_OXALIS, _
                                    .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                                    .Nom = FavoriUtil.TYPE_OXALIS, _
                                    .Adresse = appliAddress})

                    FavoriUtil.addDefaultFavoriteToRegistry(FavoriUtil.TYPE_OXALIS)
                ElseIf splittedName(splittedName.Length - 1).StartsWith(FavoriUtil.TYPE_TULIPE) Then
                    'L'adresse permet d'identifier Tulipe
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                                    .TypeAppli = FavoriUtil.TYPE_TULIPE, _
                                    .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                                    .Nom = FavoriUtil.TYPE_TULIPE, _
                                    .Adresse = appliAddress})

                    FavoriUtil.addDefaultFavoriteToRegistry(FavoriUtil.TYPE_TULIPE)
                End If

                ' The list is still empty on entry to this branch, so a non-zero count means
                ' Oxalis or Tulipe matched; the product addresses are then built beneath the typed
                ' address.
                If listeFavoris.Count > 0 Then
                    If (appliAddress.EndsWith("/")) Then
                        appliAddress = appliAddress.Substring(0, appliAddress.Length - 1)
                    End If
                    'Il y a forcément Oxalis ou Tulipe qui a été identifié
                    'Ajout des favoris pour chaque produit Torriria : Admin, Office et Request.
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                                    .TypeAppli = FavoriUtil.TYPE_OPERISADMIN, _
                                    .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                                    .Nom = FavoriUtil.TYPE_OPERISADMIN, _
                                    .Adresse = appliAddress + "/" + FavoriUtil.TYPE_OPERISADMIN})
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                                    .TypeAppli = FavoriUtil.TYPE_OPERISOFFICE, _
                                    .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                                    .Nom = FavoriUtil.TYPE_OPERISOFFICE, _
                                    .Adresse = appliAddress + "/" + FavoriUtil.TYPE_OPERISOFFICE})
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                                    .TypeAppli = FavoriUtil.TYPE_OPERISREQUEST, _
                                    .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                                    .Nom = FavoriUtil.TYPE_OPERISREQUEST, _
                                    .Adresse = appliAddress + "/" + FavoriUtil.TYPE_OPERISREQUEST})
                End If

                ' Checked independently of the previous test, so a last segment starting with
                ' TYPE_DDC yields a favorite even when no TYPE_TORRIRIA* favorite was added.
                If (splittedName(splittedName.Length - 1).StartsWith(FavoriUtil.TYPE_DDC)) Then
                    listeFavoris.Add(New FavoriUtil.Favori() With { _
                                    .TypeAppli = FavoriUtil.TYPE_DDC, _
                                    .SousTypeAppli = FavoriUtil.SOUSTYPE_AUCUN, _
                                    .Nom = FavoriUtil.TYPE_DDC, _
                                    .Adresse = appliAddress})

                    ' As with Oxalis and Tulipe, the DDC type is also passed to
                    ' addDefaultFavoriteToRegistry.
                    FavoriUtil.addDefaultFavoriteToRegistry(FavoriUtil.TYPE_DDC)
                End If

            End If

            ' Favourites are written only when something was recognised; on success the dialog
            ' closes, otherwise it stays open for correction.
            If listeFavoris.Count > 0 Then
                FavoriUtil.addFavoritesToRegistry(listeFavoris)
                Me.Close()
            Else
                MessageBox.Show("L'adresse saisie n'est pas reconnue comme une application TORRIRIA. Veuillez vérifier votre saisie.", "Prisalia", _
            MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If


        Catch ex As Exception
            ' Any exception reaching here shows the same not-responding message, including one
            ' raised by the registry calls above; when the probe fails, nothing is written.
            MessageBox.Show("L'adresse saisie ne répond pas. Veuillez vérifier votre saisie.", "Prisalia", _
            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

    End Sub
End Class
