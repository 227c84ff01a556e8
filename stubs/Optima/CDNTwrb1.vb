' Stands in for the ERP's products API (CDNTwrb1): products, product groups, attribute definitions and attributes.
Imports CDNBase

Namespace CDNTwrb1

    Public Class Towary
        Inherits ClientCollectionClass
        Friend Sub New(s As Sesja)
            MyBase.New(s, Function() New TowarClass)
        End Sub
    End Class

    Public Class TowarClass
        Inherits Towar
    End Class

    Public Class Towar
        Inherits Wiersz
        Private _Atrybuty As ClientCollectionClass
        Public Sub New()
            MyBase.New("CDN.Towary", "Twr_", "Twr_TwrId")
        End Sub
        Friend Property Kod As String
        Friend Property Nazwa As String
        Friend Property JM As String
        Public ReadOnly Property Atrybuty As ClientCollectionClass
            Get
                Return Dzieci(_Atrybuty, Function() New TwrAtrybutClass, "TwA_TwrId")
            End Get
        End Property
    End Class

    Public Class TwrAtrybutClass
        Inherits TwrAtrybut
    End Class

    Public Class TwrAtrybut
        Inherits Atrybut
        Public Sub New()
            MyBase.New("CDN.TwrAtrybuty", "TwA_", "TwA_TwAId")
        End Sub
    End Class

    Public Class DefAtrybuty
        Inherits ClientCollectionClass
        Friend Sub New(s As Sesja)
            MyBase.New(s, Function() New DefAtrybutClass)
        End Sub
    End Class

    Public Class DefAtrybutClass
        Inherits DefAtrybut
    End Class

    Public Class DefAtrybut
        Inherits Wiersz
        Public Sub New()
            MyBase.New("CDN.DefAtrybuty", "DeA_", "DeA_DeAId")
        End Sub
        Public Property Kod As String
        Public Property Format As Integer
    End Class

    Public Class TwrGrupaClass
        Inherits Wiersz
        Private _Atrybuty As ClientCollectionClass
        Public Sub New()
            MyBase.New("CDN.TwrGrupy", "TwG_", "TwG_TwGID")
        End Sub
        Public ReadOnly Property Atrybuty As ClientCollectionClass
            Get
                Return Dzieci(_Atrybuty, Function() New TwrGrupyAtrybutClass, "TwGA_TwGId")
            End Get
        End Property
    End Class

    Public Class TwrGrupyAtrybutClass
        Inherits Atrybut
        Public Sub New()
            MyBase.New("CDN.TwrGrupyAtrybuty", "TwGA_", "TwGA_TwGAId")
        End Sub
    End Class

End Namespace
