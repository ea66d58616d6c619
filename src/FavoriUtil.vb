''' <summary>
''' Keeps named favourites in the registry, one string value per favourite under a favoris subkey.
''' The value name is the favourite's name and the data is the type, an optional sub-type and the
''' address, joined by the two separator fields. Machine-wide favourites in the 64-bit local-machine
''' hive take precedence over the user's. lireFavoriParDefautRegistre sets the module-wide HKLM flag
''' when that machine subkey exists, and the later list and address reads follow the flag, so it has
''' to run before them to see machine favourites. Adding, deleting and storing the default always
''' write to the current user's key.
''' </summary>
Module FavoriUtil

    ''' <summary>
    ''' Both separators are single characters, which the parser relies on when it skips exactly
    ''' index + 1 to get past one.
    ''' </summary>
    Public SEP_REGISTRY As String = "ñ"
    Public SEP_REGISTRY_TYPESOUSTYPE As String = "ð"

    ''' <summary>
    ''' Plain value type, so a default instance has all four fields Nothing. List.Find returns such
    ''' an instance when nothing matches.
    ''' </summary>
    Public Structure Favori
        Private mTypeAppli As String
        Private mSousTypeAppli As String
        Private mNom As String
        Private mAdresse As String

        Public Property TypeAppli As String
            Get
                Return mTypeAppli
            End Get
            Set(value As String)
                mTypeAppli = value
            End Set
        End Property

        Public Property SousTypeAppli As String
            Get
                Return mSousTypeAppli
            End Get
            Set(value As String)
                mSousTypeAppli = value
            End Set
        End Property

        Public Property Nom As String
            Get
                Return mNom
            End Get
            Set(value As String)
                mNom = value
            End Set
        End Property

        Public Property Adresse As String
            Get
                Return mAdresse
            End Get
            Set(value As String)
                mAdresse = value
            End Set
        End Property

        ''' <summary>
        ''' True for six types: DDC, the three Admin/Office/Request types, Oxalis and Tulipe.
        ''' GeOxalis, both WebSocket types, FlexConnect, Autre and EditeurHTML give False.
        ''' handleOxalisNavigation uses it to decide which addresses open as their own application.
        ''' </summary>
        Public ReadOnly Property IsApplicationTorriria As Boolean
            Get
                Return mTypeAppli = TYPE_DDC Or mTypeAppli = TYPE_OPERISADMIN Or
                       mTypeAppli = TYPE_OPERISOFFICE Or mTypeAppli = TYPE_OPERISREQUEST Or
                       mTypeAppli = TYPE_OXALIS Or mTypeAppli = TYPE_TULIPE
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' These are the exact type strings written into and read back from the registry data, so
    ''' changing one orphans favourites already stored under the old text.
    ''' </summary>
    Public TYPE_OXALIS As String = "Oxalis"
    Public TYPE_GEOXALIS As String = "GeOxalis"
    Public TYPE_WEBSOCKETCONNECT As String = "WebSocketConnect"
    Public TYPE_WEBSOCKETCONNECTDDC As String = "WebSocketConnectDDC"
    Public TYPE_TULIPE As String = "Tulipe"
    Public TYPE_DDC As String = "DDC"
    Public TYPE_OPERISADMIN As String = "TorririaAdmin"
    Public TYPE_OPERISOFFICE As String = "TorririaOffice"
    Public TYPE_OPERISREQUEST As String = "TorririaRequest"
    Public TYPE_FLEXCONNECT As String = "FlexConnect"
    Public TYPE_AUTRE As String = "Autre"
    Public TYPE_EDITEURHTML As String = "EditeurHTML"

    ''' <summary>
    ''' An empty sub-type means "none". The writer then leaves out the sub-type part, and the reader
    ''' returns this value whenever no sub-type separator is found.
    ''' </summary>
    Public SOUSTYPE_AUCUN As String = ""
    Public SOUSTYPE_PORTAIL As String = "Portail"

    ''' <summary>
    ''' Set to True only by lireFavoriParDefautRegistre, and nothing in this module sets it back to
    ''' False.
    ''' </summary>
    Public HKLM As Boolean = False

    ''' <summary>
    ''' Creates the user's favoris key chain unless the machine hive already has a favoris subkey,
    ''' in which case nothing is created for the user.
    ''' </summary>
    Public Sub initialiserFavoris()
        Dim baseKey As Microsoft.Win32.RegistryKey
        baseKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)

        Dim key As Microsoft.Win32.RegistryKey
        key = baseKey.OpenSubKey("SOFTWARE\TORRIRIA\Prisalia\favoris")
        If Not key Is Nothing Then
            key.Close()
            baseKey.Close()
            Exit Sub
        End If

        If Microsoft.Win32.Registry.CurrentUser.GetValue("Software") Is Nothing Then
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software").Close()
        End If
        If Microsoft.Win32.Registry.CurrentUser.GetValue("Software\TORRIRIA") Is Nothing Then
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\TORRIRIA").Close()
        End If
        If Microsoft.Win32.Registry.CurrentUser.GetValue("Software\TORRIRIA\Prisalia") Is Nothing Then
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\TORRIRIA\Prisalia").Close()
        End If
        If Microsoft.Win32.Registry.CurrentUser.GetValue("Software\TORRIRIA\Prisalia\favoris") Is Nothing Then
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\TORRIRIA\Prisalia\favoris").Close()
        End If
    End Sub

    ''' <summary>
    ''' Stores the favourite's name, not its address. Nothing is written when the user Prisalia key
    ''' is missing.
    ''' </summary>
    Public Sub addDefaultFavoriteToRegistry(ByVal favori As String)
        ' Any previous default is replaced. Only the name goes in, and lireFavoriParDefautRegistre
        ' later checks it against the machine list.
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia", True)
        If key IsNot Nothing Then
            key.SetValue("defaut", favori)
            key.Close()
        End If
    End Sub

    Public Sub addFavoritesToRegistry(favoritesToAdd As List(Of Favori))
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia\favoris", True)
        If key IsNot Nothing Then
            For Each favori As Favori In favoritesToAdd
                ' Nothing and SOUSTYPE_AUCUN both produce the form without a sub-type, and the
                ' reader maps both back to SOUSTYPE_AUCUN.
                If favori.SousTypeAppli IsNot Nothing Then
                    If favori.SousTypeAppli.Equals(SOUSTYPE_AUCUN) Then
                        key.SetValue(favori.Nom, favori.TypeAppli & SEP_REGISTRY & favori.Adresse)
                    Else
                        key.SetValue(favori.Nom, favori.TypeAppli & SEP_REGISTRY_TYPESOUSTYPE & favori.SousTypeAppli & SEP_REGISTRY & favori.Adresse)
                    End If
                Else
                    key.SetValue(favori.Nom, favori.TypeAppli & SEP_REGISTRY & favori.Adresse)
                End If
            Next
            key.Close()
        End If
    End Sub

    ''' <summary>
    ''' Only Nom is used to find each value; the other fields of each Favori play no part.
    ''' </summary>
    Public Sub deleteFavoritesFromRegistry(favoritesToDelete As List(Of Favori))
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia\favoris", True)
        If key IsNot Nothing Then
            For Each favori As Favori In favoritesToDelete
                key.DeleteValue(favori.Nom)
            Next
            key.Close()
        End If

    End Sub

    ''' <summary>
    ''' Picks the machine or the user favoris key from the HKLM flag, then hands the opened key to
    ''' the private overload, which closes it.
    ''' </summary>
    Public Function LireFavorisRegistre() As List(Of Favori)
        Dim liste As List(Of Favori)

        If HKLM Then
            liste = LireFavorisRegistre(Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64).OpenSubKey("SOFTWARE\TORRIRIA\Prisalia\favoris"))
        Else
            liste = LireFavorisRegistre(Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\TORRIRIA\Prisalia\favoris"))
        End If

        Return liste
    End Function


    ''' <summary>
    ''' Returns an empty list, never Nothing, when the key is missing. It closes the key it is
    ''' given, so callers pass a freshly opened key and do not use it afterwards.
    ''' </summary>
    Private Function LireFavorisRegistre(key As Microsoft.Win32.RegistryKey) As List(Of Favori)
        Dim liste As New List(Of Favori)
        If key IsNot Nothing Then
            Dim valeursRegistre As String()
            valeursRegistre = key.GetValueNames()
            For Each valeur As String In valeursRegistre
                Dim donnees, typeAppli, sousTypeAppli, adresse As String
                ' ToString turns non-string registry values, such as numbers, into text so that
                ' they go through the same parsing.
                donnees = key.GetValue(valeur).ToString()

                Dim index As Integer = donnees.IndexOf(SEP_REGISTRY)
                If (index > -1) Then
                    typeAppli = donnees.Substring(0, index)
                    adresse = donnees.Substring(index + 1)
                    ' The sub-type is split off only inside the type part, at its first
                    ' SEP_REGISTRY_TYPESOUSTYPE. The example then yields type "Oxalis" and
                    ' sub-type "Portail".
                    index = typeAppli.IndexOf(SEP_REGISTRY_TYPESOUSTYPE)
                    If (index > -1) Then
                        sousTypeAppli = typeAppli.Substring(index + 1)
                        typeAppli = typeAppli.Substring(0, index)
                    Else
                        sousTypeAppli = SOUSTYPE_AUCUN
                    End If
                Else
                    ' Data with no SEP_REGISTRY at all becomes an Autre favourite whose address is
                    ' the whole data.
                    typeAppli = TYPE_AUTRE
                    sousTypeAppli = SOUSTYPE_AUCUN
                    adresse = donnees
                End If

                liste.Add(New Favori() With {
                          .TypeAppli = typeAppli,
                          .SousTypeAppli = sousTypeAppli,
                          .Nom = valeur,
                          .Adresse = adresse
                       })
            Next
            key.Close()
        End If
        Return liste
    End Function

    ''' <summary>
    ''' Returns the user's default favourite name. When the machine favoris subkey exists, it first
    ''' checks that name against the machine list. If the user has no usable default, it falls back
    ''' to the machine default and copies it into the user key. The result is "" when neither hive
    ''' supplies one.
    ''' </summary>
    Public Function lireFavoriParDefautRegistre() As String
        Dim favoriParDefaut As String = Nothing
        Dim favoriParDefautHKLM As String = ""

        Dim valide As Boolean
        Dim tempFavori As Favori

        Dim baseKey As Microsoft.Win32.RegistryKey
        baseKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)

        Dim key As Microsoft.Win32.RegistryKey
        key = baseKey.OpenSubKey("SOFTWARE\TORRIRIA\Prisalia")
        If Not key Is Nothing Then
            Dim favorisKey As Microsoft.Win32.RegistryKey = key.OpenSubKey("favoris")
            If Not favorisKey Is Nothing Then
                favorisKey.Close()
                ' The only place HKLM becomes True, which switches the later reads in
                ' LireFavorisRegistre and lireFavoriAdresseRegistre to the machine hive.
                HKLM = True
                favoriParDefautHKLM = key.GetValue("defaut", "")
            End If
            key.Close()
        End If

        ' Opened writable so that an invalid default can be deleted and the machine default copied
        ' in further down.
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia", True)
        If key IsNot Nothing Then
            favoriParDefaut = key.GetValue("defaut")

            If favoriParDefaut IsNot Nothing Then
                ' A whitespace-only default skips validation and is returned as is. Example: " "
                ' is returned and the machine default is not applied.
                If Not favoriParDefaut.Trim.Equals("") Then
                    ' Validation happens only against machine favourites. Without the machine
                    ' subkey, the user default is returned unchecked.
                    If HKLM Then
                        Dim listeTemp As List(Of Favori) = LireFavorisRegistre(baseKey.OpenSubKey("SOFTWARE\TORRIRIA\Prisalia\favoris"))
                        If listeTemp Is Nothing Then
                            baseKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.CurrentUser, Microsoft.Win32.RegistryView.Registry64)
                            listeTemp = LireFavorisRegistre(baseKey.OpenSubKey("SOFTWARE\TORRIRIA\Prisalia\favoris"))
                        End If

                        valide = False
                        For Each tempFavori In listeTemp
                            ' String.Equals is ordinal, so the stored default must match a
                            ' favourite's name with the same case to count as valid.
                            If tempFavori.Nom.Equals(favoriParDefaut) Then
                                valide = True
                                Exit For
                            End If
                        Next
                        If Not valide Then
                            favoriParDefaut = Nothing
                            ' Removing the stale default lets the fallback below replace it with
                            ' the machine default.
                            key.DeleteValue("defaut")
                        End If
                    End If
                End If
            End If
        End If

        ' Reached when the user key or its default is missing, or the default was just found
        ' invalid. A non-blank machine default is saved for the user, so the next call finds it
        ' directly.
        If favoriParDefaut Is Nothing Then
            If (Not favoriParDefautHKLM.Trim.Equals("")) And key IsNot Nothing Then
                key.SetValue("defaut", favoriParDefautHKLM)
            End If
            favoriParDefaut = favoriParDefautHKLM
        End If

        If key IsNot Nothing Then
            key.Close()
        End If

        ' baseKey may have been reopened on the user hive above; whichever instance it holds last
        ' is closed here.
        baseKey.Close()

        Return favoriParDefaut
    End Function

    ''' <summary>
    ''' Returns the stored data string for that name as is, type prefix and separators included,
    ''' from the hive chosen by HKLM. Returns "" when the key or the name is missing.
    ''' </summary>
    Public Function lireFavoriAdresseRegistre(ByVal favori As String) As String
        Dim adresse As String = ""

        Dim key As Microsoft.Win32.RegistryKey
        If HKLM Then
            Dim baseKey As Microsoft.Win32.RegistryKey
            baseKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
            key = baseKey.OpenSubKey("Software\TORRIRIA\Prisalia\favoris")
            baseKey.Close()
        Else
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\TORRIRIA\Prisalia\favoris")
        End If
        If key IsNot Nothing Then
            adresse = key.GetValue(favori, "")
            key.Close()
        End If

        Return adresse
    End Function

End Module
