' Holds a record's merge fields and bookmarks, and every get and set passes the array through
' VB6.CopyArray.
Imports Microsoft.VisualBasic.Compatibility

Class Record

#Region "Propriétés"

    Private pChampsFusion() As ChampFusion
    ''' <summary>
    ''' Callers get a copy of the stored array and never the array itself.
    ''' </summary>
    Property champsFusion() As ChampFusion()
        Get
            Return VB6.CopyArray(pChampsFusion)
        End Get
        Set(ByVal value As ChampFusion())
            pChampsFusion = VB6.CopyArray(value)
        End Set
    End Property

    Private pSignets() As Signet
    Property signets() As Signet()
        Get
            Return VB6.CopyArray(pSignets)
        End Get
        Set(ByVal value As Signet())
            pSignets = VB6.CopyArray(value)
        End Set
    End Property

#End Region

End Class
