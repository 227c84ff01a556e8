''' <summary>
''' Finds the first element in a collection of DostawaElem objects whose attribute slots satisfy
''' every requested code/value pair and whose IloscDostepna covers the required quantity. The public
''' function walks the collection in order and calls the private helper once per requested pair. The
''' helper checks slots Cecha1 through Cecha10 and returns the element's TrSIdDost, or -1 when no
''' slot matches. An element is chosen only when every pair produced an ID, and that element's
''' TrSIdDost is returned. The result is -1 when no element qualifies, and the codes and values
''' arrays are read by the same index.
''' </summary>
Public Module JK_OPT_Cechy

    ''' <summary>
    ''' Both sides are trimmed and upper-cased, so " ab " matches "AB". Because a match in any slot
    ''' yields the same TrSIdDost, slot order does not change the result. The quantity test is part
    ''' of every slot condition, so an element with too little IloscDostepna always gives -1.
    ''' </summary>
    Private Function Oddaj_ID_Dostawy_pom(_dostawa As CDNHlmn.DostawaElem, _Cecha_Kod As String, _Wartosc As String, _Ilosc_Wymagana As Double) As Integer
        Dim _pom_ID_Dostawy = -1
        _Wartosc = _Wartosc.Trim.ToUpper
        _Cecha_Kod = _Cecha_Kod.Trim.ToUpper

        If _dostawa.Cecha1_Kod.Trim.ToUpper = _Cecha_Kod And _dostawa.Cecha1_Wartosc.Trim.ToUpper = _Wartosc And _dostawa.IloscDostepna >= _Ilosc_Wymagana Then
            _pom_ID_Dostawy = _dostawa.TrSIdDost
        Else
            If _dostawa.Cecha2_Kod.Trim.ToUpper = _Cecha_Kod And _dostawa.Cecha2_Wartosc.Trim.ToUpper = _Wartosc And _dostawa.IloscDostepna >= _Ilosc_Wymagana Then
                _pom_ID_Dostawy = _dostawa.TrSIdDost
            Else
                If _dostawa.Cecha3_Kod.Trim.ToUpper = _Cecha_Kod And _dostawa.Cecha3_Wartosc.Trim.ToUpper = _Wartosc And _dostawa.IloscDostepna >= _Ilosc_Wymagana Then
                    _pom_ID_Dostawy = _dostawa.TrSIdDost
                Else
                    If _dostawa.Cecha4_Kod.Trim.ToUpper = _Cecha_Kod And _dostawa.Cecha4_Wartosc.Trim.ToUpper = _Wartosc And _dostawa.IloscDostepna >= _Ilosc_Wymagana Then
                        _pom_ID_Dostawy = _dostawa.TrSIdDost
                    Else
                        If _dostawa.Cecha5_Kod.Trim.ToUpper = _Cecha_Kod And _dostawa.Cecha5_Wartosc.Trim.ToUpper = _Wartosc And _dostawa.IloscDostepna >= _Ilosc_Wymagana Then
                            _pom_ID_Dostawy = _dostawa.TrSIdDost
                        Else
                            If _dostawa.Cecha6_Kod.Trim.ToUpper = _Cecha_Kod And _dostawa.Cecha6_Wartosc.Trim.ToUpper = _Wartosc And _dostawa.IloscDostepna >= _Ilosc_Wymagana Then
                                _pom_ID_Dostawy = _dostawa.TrSIdDost
                            Else
                                If _dostawa.Cecha7_Kod.Trim.ToUpper = _Cecha_Kod And _dostawa.Cecha7_Wartosc.Trim.ToUpper = _Wartosc And _dostawa.IloscDostepna >= _Ilosc_Wymagana Then
                                    _pom_ID_Dostawy = _dostawa.TrSIdDost
                                Else
                                    If _dostawa.Cecha8_Kod.Trim.ToUpper = _Cecha_Kod And _dostawa.Cecha8_Wartosc.Trim.ToUpper = _Wartosc And _dostawa.IloscDostepna >= _Ilosc_Wymagana Then
                                        _pom_ID_Dostawy = _dostawa.TrSIdDost
                                    Else
                                        If _dostawa.Cecha9_Kod.Trim.ToUpper = _Cecha_Kod And _dostawa.Cecha9_Wartosc.Trim.ToUpper = _Wartosc And _dostawa.IloscDostepna >= _Ilosc_Wymagana Then
                                            _pom_ID_Dostawy = _dostawa.TrSIdDost
                                        Else
                                            If _dostawa.Cecha10_Kod.Trim.ToUpper = _Cecha_Kod And _dostawa.Cecha10_Wartosc.Trim.ToUpper = _Wartosc And _dostawa.IloscDostepna >= _Ilosc_Wymagana Then
                                                _pom_ID_Dostawy = _dostawa.TrSIdDost
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Return _pom_ID_Dostawy
    End Function

    ''' <summary>
    ''' Example: codes {"A","B"}, values {"x","y"}, required 3, and an element with Cecha1 A=x,
    ''' Cecha3 B=y and IloscDostepna 5. The helper returns that element's ID twice, the count 2
    ''' equals the array length, and the ID is returned.
    ''' </summary>
    Public Function JK_OPT_Cechy_Oddaj_ID_Dostawy(_Dostawy As CDNBase.ClientCollectionClass, pom_Kody_Cech_RW() As String, dane() As String, _Ilosc_Wymagana As Double) As Integer
        Dim _pom_ID_Dostawy As Integer = -1

        For Each _Dostawa As CDNHlmn.DostawaElem In _Dostawy
            Dim _pom_ID_Dostaw As New ArrayList

            ' dane(i) is read for each code index, so dane must be at least as long as
            ' pom_Kody_Cech_RW.
            For i As Integer = 0 To pom_Kody_Cech_RW.Length - 1

                Dim _pom_ID_Przesuniecie As Integer = Oddaj_ID_Dostawy_pom(_Dostawa, pom_Kody_Cech_RW(i), dane(i), _Ilosc_Wymagana)

                If _pom_ID_Przesuniecie > -1 Then
                    _pom_ID_Dostaw.Add(_pom_ID_Przesuniecie)
                End If
            Next

            ' The count reaches the array length only when every pair matched. With an empty codes
            ' array this holds at once, _pomocnicza stays Nothing, and CInt turns it into 0 for
            ' the first element.
            If _pom_ID_Dostaw.Count = pom_Kody_Cech_RW.Length Then
                Dim _prawda As Boolean = True
                Dim _pomocnicza As Object = Nothing
                For Each _pom As Object In _pom_ID_Dostaw
                    If IsNothing(_pomocnicza) Then
                        _pomocnicza = _pom
                    End If
                    If _pom <> _pomocnicza Then
                        _prawda = False
                    End If
                Next
                If _prawda = True Then
                    _pom_ID_Dostawy = CInt(_pomocnicza)
                    ' The search stops at the first qualifying element, so collection order
                    ' decides between several candidates.
                    Exit For
                End If
            End If

        Next
        Return _pom_ID_Dostawy
    End Function

End Module
