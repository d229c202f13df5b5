''' <summary>
''' Derives feature limits from two flags. Supporters get six destinations instead of two and the
''' Supporter Edition name. Profiles and advanced options open to supporters, or whenever
''' development features are enabled, but that flag leaves the destination limit and edition name
''' unchanged.
''' </summary>
Public Class ProductEntitlements
    Public Property IsSupporter As Boolean

    Public Property EnableDevelopmentFeatures As Boolean

    Public ReadOnly Property MaximumDestinations As Integer
        Get
            Return If(IsSupporter, 6, 2)
        End Get
    End Property

    Public ReadOnly Property ProfilesEnabled As Boolean
        Get
            Return IsSupporter OrElse EnableDevelopmentFeatures
        End Get
    End Property

    Public ReadOnly Property AdvancedOptionsEnabled As Boolean
        Get
            Return IsSupporter OrElse EnableDevelopmentFeatures
        End Get
    End Property

    Public ReadOnly Property EditionName As String
        Get
            Return If(IsSupporter, "Supporter Edition", "Free Edition")
        End Get
    End Property
End Class
