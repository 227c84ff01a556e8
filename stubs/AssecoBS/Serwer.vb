' Stands in for the Asseco BS WMS web service: takes the SOAP requests of Module_AssecoBS on http://127.0.0.1:8089/.
Namespace AssecoBS

    Module Serwer

        Const Adres As String = "http://127.0.0.1:8089/"
        Const Katalog As String = "/tmp/jk_assecobs"
        Const NS As String = "http://www.assecobs.pl"

        ' operacja => element rekordu, element klucza
        ReadOnly Operacje As New Dictionary(Of String, String()) From {
            {"ThorGroupMaterialAdd", {"ThorGroupMaterialAddData", "Path"}},
            {"WMS_MATERIAL_MODIFY", {"WMSMaterialData", "MaterialCode"}},
            {"WMS_DOC_CREATE", {"WMSDocData", "DocId"}}}

        Sub Main()
            Directory.CreateDirectory(Katalog)
            Dim sluchacz As New HttpListener
            sluchacz.Prefixes.Add(Adres)
            sluchacz.Start()
            Console.WriteLine("AssecoBS: " & Adres & ", przyjęte rekordy w " & Katalog)
            Do
                Dim k As HttpListenerContext = sluchacz.GetContext()
                Dim zadanie As String
                Using r As New StreamReader(k.Request.InputStream, Encoding.UTF8)
                    zadanie = r.ReadToEnd()
                End Using
                Dim odp As Byte() = Encoding.UTF8.GetBytes(Odpowiedz(zadanie))
                k.Response.ContentType = "text/xml; charset=utf-8"
                k.Response.ContentLength64 = odp.Length
                k.Response.OutputStream.Write(odp, 0, odp.Length)
                k.Response.Close()
            Loop
        End Sub

        ' Each record with its key is appended to <Katalog>/<operacja>.xml and answered Status 1;
        ' a record without the key (a document without lines) is answered Status 0 with a message.
        Function Odpowiedz(zadanie As String) As String
            Dim operacja As String = "Fault"
            Dim wyniki As New StringBuilder
            Try
                Dim x As New XmlDocument
                x.LoadXml(zadanie)
                Dim nm As New XmlNamespaceManager(x.NameTable)
                nm.AddNamespace("ass", NS)
                Dim op As XmlNode = x.SelectSingleNode("/*[local-name()='Envelope']/*[local-name()='Body']/ass:*", nm)
                If op Is Nothing OrElse Not Operacje.ContainsKey(op.LocalName) Then Throw New Exception("nieznana operacja")
                operacja = op.LocalName
                Dim rekord As String = Operacje(operacja)(0), pole As String = Operacje(operacja)(1)
                Dim rekordy As XmlNodeList = op.SelectNodes("ass:*/ass:" & rekord, nm)
                If rekordy.Count = 0 Then wyniki.Append(Wynik("", "brak rekordów " & rekord))
                For Each rek As XmlElement In rekordy
                    Dim klucz As String = If(rek.SelectSingleNode("ass:" & pole, nm)?.InnerText, "").Trim
                    Dim blad As String = ""
                    If klucz = "" Then
                        blad = "pusty klucz " & pole
                    ElseIf operacja = "WMS_DOC_CREATE" AndAlso rek.SelectNodes("ass:ArrayWMSDocLines/ass:WMSDocLines", nm).Count = 0 Then
                        blad = "dokument " & klucz & " bez pozycji"
                    Else
                        File.AppendAllText(Path.Combine(Katalog, operacja & ".xml"), rek.OuterXml & vbLf)
                    End If
                    wyniki.Append(Wynik(klucz, blad))
                Next
            Catch ex As Exception
                wyniki.Append(Wynik("", ex.Message))
            End Try
            Return "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><" & operacja & "Response xmlns=""" & NS & """>" &
                   wyniki.ToString & "</" & operacja & "Response></soap:Body></soap:Envelope>"
        End Function

        Function Wynik(klucz As String, blad As String) As String
            Return "<Result><Key>" & Security.SecurityElement.Escape(klucz) & "</Key><Status>" & If(blad = "", "1", "0") & "</Status><Message>" &
                   Security.SecurityElement.Escape(If(blad = "", "OK", blad)) & "</Message></Result>"
        End Function

    End Module

End Namespace
