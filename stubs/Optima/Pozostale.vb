' Stands in for the ERP's contractors (CDNHeal) and document numbering (OP_KASBOLib) API.
Imports CDNBase

Namespace CDNHeal
    Public Class Kontrahent
        Inherits Wiersz
        Public Sub New()
            MyBase.New("CDN.Kontrahenci", "Knt_", "Knt_KntId")
        End Sub
        <Kolumna("Kod")> Public Property Akronim As String
        Public Property Nazwa1 As String
    End Class
End Namespace

Namespace OP_KASBOLib
    Public Class Numerator
        Private ReadOnly _Dokument As CDNHlmn.DokumentHaMag
        Friend Sub New(d As CDNHlmn.DokumentHaMag)
            _Dokument = d
        End Sub
        Public WriteOnly Property DefinicjaDokumentu As DefinicjaDokumentu
            Set(v As DefinicjaDokumentu)
                _Dokument.DDfId = v.ID
            End Set
        End Property
        ''' <summary>
        ''' In this stub the series is stored in Seria but never enters the document number.
        ''' </summary>
        Public WriteOnly Property Rejestr As String
            Set(v As String)
                _Dokument.Seria = v
            End Set
        End Property
    End Class

    Public Class DefinicjaDokumentu
        Inherits Wiersz
        Public Sub New()
            MyBase.New("CDN.DokDefinicje", "DDf_", "DDf_DDfID")
        End Sub
    End Class
End Namespace
