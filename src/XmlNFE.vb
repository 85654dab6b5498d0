' Loads an NF-e XML into a module-level DataSet and hands its sections back as typed data objects.
' RetornaDadosNfeXml must run first. It reads the version and key, then has ValidaXmlNfe reload
' the XML under that version's schema and cache the rows for ide, emit, dest, addresses, delivery
' and volume, plus the prod table. The other Retorna functions read only those cached rows, so
' they always reflect the note loaded last, and every caller shares them. Text comparisons here
' are case-insensitive. The protocol lookup uses its own separate DataSet.
Option Compare Text
Imports System.Xml
Imports System.IO

Public Module XmlNFE
    ''' <summary>
    ''' Cached section rows set by ValidaXmlNfe; the delivery and volume rows are only assigned when
    ''' present, so otherwise they keep the previous note's rows.
    ''' </summary>
    Dim _drIdeNFE As DataRow
    Dim _drEmitNFE As DataRow
    Dim _drEnderEmitNFE As DataRow
    Dim _drDestNFE As DataRow
    Dim _drEnderDestNFE As DataRow
    Dim _drEnderEntregaNFE As DataRow
    Dim _drVolumeNFE As DataRow
    Dim _dsNFE As New DataSet
    Dim _dsProtNFE As New DataSet
    Dim _dtItensNFE As New DataTable

    ''' <summary>
    ''' The schema file name comes from the version, so version "4.00" loads "nfe_v4.00.xsd" from
    ''' bySchemaPath. Reading the schema before the data gives the DataSet every table the schema
    ''' defines, so optional sections exist as empty tables.
    ''' </summary>
    Private Sub ValidaXmlNfe(ByVal byXmlNFE As String, ByVal bySchemaPath As String, ByVal byVersao As String)
        Dim sSchemaFilename = String.Format("nfe_v{0}.xsd", byVersao)
        Dim sSchemaStr As String = Path.Combine(bySchemaPath, sSchemaFilename)

        'Carrega o DataSet e o Schema
        _dsNFE = New DataSet
        _dsNFE.ReadXmlSchema(sSchemaStr)
        _dsNFE.ReadXml(XmlReader.Create(New StringReader(byXmlNFE)))

        'Carrega os DataRows com os dados da nota
        _drIdeNFE = _dsNFE.Tables("ide").Rows(0)
        _drEmitNFE = _dsNFE.Tables("emit").Rows(0)
        _drEnderEmitNFE = _dsNFE.Tables("enderemit").Rows(0)
        _drDestNFE = _dsNFE.Tables("dest").Rows(0)
        _drEnderDestNFE = _dsNFE.Tables("enderdest").Rows(0)
        Try
            ' With no delivery section, the table is empty and Rows(0) throws; the empty Catch
            ' swallows this.
            _drEnderEntregaNFE = _dsNFE.Tables("entrega").Rows(0)
        Catch ex As Exception

        End Try

        If _dsNFE.Tables("vol").Rows.Count > 0 Then
            _drVolumeNFE = _dsNFE.Tables("vol").Rows(0)
        End If
        _dtItensNFE = _dsNFE.Tables("prod")
    End Sub

    Public Function RetornaDadosNfeXml(ByVal byXmlNFE As String, ByVal byCaminhoSchema As String) As DadosNFE

        ' This first read runs without a schema, only to learn the version that picks the schema
        ' file; ValidaXmlNfe then replaces the DataSet.
        _dsNFE.Reset()
        _dsNFE.ReadXml(XmlReader.Create(New StringReader(byXmlNFE)))

        Dim dados As New DadosNFE

        dados.Versao = _dsNFE.Tables("infNFe").Rows(0).Item("Versao")
        ' Column lookup ignores case, so "Versao" and "ID" match the attributes versao and Id;
        ' only the digits of Id are kept.
        dados.Chave = SoNumeros(_dsNFE.Tables("infNFe").Rows(0).Item("ID"), "")

        ValidaXmlNfe(byXmlNFE, byCaminhoSchema, dados.Versao)
        Return dados
    End Function

    Public Function RetornaDadosIdentificacaoNfeXml(ByVal byEspelho As Boolean) As DadosIdentificacaoNFE

        'Identificação
        Dim _DadosIdentificacao As New DadosIdentificacaoNFE
        _DadosIdentificacao.Ambiente = CInt(_drIdeNFE("tpAmb"))
        _DadosIdentificacao.Tipo = _drIdeNFE("tpNF")
        ' Numero gets group separators from the current culture, so nNF 1234 shows as "1.234"
        ' under pt-BR.
        _DadosIdentificacao.Numero = Format(CDbl(_drIdeNFE("nNF")), "###,###,##0")
        _DadosIdentificacao.Serie = _drideNFE("serie")
        _DadosIdentificacao.Espelho = byEspelho

        Return _DadosIdentificacao
    End Function

    Public Function RetornaDadosEmitenteNfe(byImprimeNomeFantasia As Boolean) As DadosEmitenteNFE
        Dim _DadosEmitente As New DadosEmitenteNFE

        _DadosEmitente.Nome = If(byImprimeNomeFantasia, _drEmitNFE("xFant"), _drEmitNFE("xNOME"))

        ' CNPJ is preferred and CPF is used otherwise; the mask puts back leading zeros that CDbl
        ' dropped, so "01234567000189" becomes "01.234.567/0001-89".
        If Not IsDBNull(_drEmitNFE("CNPJ")) Then
            _DadosEmitente.Documento = Format(CDbl(_drEmitNFE("CNPJ")), "00\.000\.000\/0000\-00")
        Else
            _DadosEmitente.Documento = Format(CDbl(_drEmitNFE("CPF")), "000\.000\.000\-00")
        End If

        _DadosEmitente.IE = _drEmitNFE("IE")

        Dim _DadosEnderecoEmitente As New DadosEndereco
        _DadosEnderecoEmitente.Endereco = String.Format("{0}, {1} - {2}", _drEnderEmitNFE("xLGR"), _drEnderEmitNFE("NRO"), _drEnderEmitNFE("xbairro"))

        _DadosEnderecoEmitente.Cidade = _drEnderEmitNFE("xmun")
        _DadosEnderecoEmitente.CEP = Format(CDbl(_drEnderEmitNFE("cep")), "00\.000\-000")
        _DadosEnderecoEmitente.UF = _drEnderEmitNFE("UF")
        ' Parentheses are stripped before the number is parsed; ten digits use the landline mask,
        ' so "1133334444" becomes "(11) 3333-4444", and other lengths use the five-digit mask; a
        ' blank phone leaves Fone as Nothing.
        If Not IsDBNull(_drEnderEmitNFE("Fone")) AndAlso Not String.IsNullOrWhiteSpace(_drEnderEmitNFE("Fone")) Then
            If Len(_drEnderEmitNFE("Fone")) = 10 Then
                _DadosEnderecoEmitente.Fone = Format(CDbl(Replace(Replace(_drEnderEmitNFE("fone"), "(", ""), ")", "")), "\(00\) 0000\-0000")
            Else
                _DadosEnderecoEmitente.Fone = Format(CDbl(Replace(Replace(_drEnderEmitNFE("fone"), "(", ""), ")", "")), "\(00\) 00000\-0000")
            End If
        End If

        _DadosEmitente.Endereco = _DadosEnderecoEmitente

        Return _DadosEmitente
    End Function

    Public Function RetornaDadosDestinatario(ByVal byVersao As String) As DadosDestinatarioNFE
        'Destinatario
        Dim _DadosDestinatario As New DadosDestinatarioNFE
        _DadosDestinatario.Nome = _drDestNFE("xNome")

        If Not IsDBNull(_drDestNFE("CNPJ")) Then
            _DadosDestinatario.Documento = Format(CDbl(_drDestNFE("CNPJ")), "00\.000\.000\/0000\-00")
        ElseIf Not IsDBNull(_drDestNFE("CPF")) Then
            _DadosDestinatario.Documento = Format(CDbl(_drDestNFE("CPF")), "000\.000\.000\-00")
        Else
            ' For a foreign recipient, a missing or non-numeric idEstrangeiro leaves Documento as
            ' Nothing.
            Try
                'Exterior
                _DadosDestinatario.Documento = Format(CDbl(_drDestNFE("idEstrangeiro")), "00000000000")
            Catch ex As Exception
            End Try
        End If
        _DadosDestinatario.IE = ValNull(_drDestNFE("IE"), "")

        Dim _DadosEnderecoDestinatario As New DadosEndereco
        _DadosEnderecoDestinatario.Endereco = String.Format("{0}, {1}", _drEnderDestNFE("xLGR"), _drEnderDestNFE("NRO"))
        ' The complement (xCpl) is appended only for versions other than 1.10 and 2.00.
        If byVersao <> "1.10" And byVersao <> "2.00" Then
            If Not IsDBNull(_drEnderDestNFE("xCpl")) Then
                _DadosEnderecoDestinatario.Endereco &= String.Format(" - {0}", _drEnderDestNFE("xCpl"))
            End If
        End If

        _DadosEnderecoDestinatario.Endereco &= String.Format(" - {0}", _drEnderDestNFE("xbairro"))
        _DadosEnderecoDestinatario.Cidade = _drEnderDestNFE("xmun")
        Try
            ' A missing or non-numeric CEP leaves the field as Nothing instead of failing the
            ' call.
            _DadosEnderecoDestinatario.CEP = Format(CDbl(_drEnderDestNFE("cep")), "00\.000\-000")
        Catch ex As Exception

        End Try

        _DadosEnderecoDestinatario.UF = _drEnderDestNFE("UF")

        _DadosDestinatario.Endereco = _DadosEnderecoDestinatario

        Dim _DadosEntrega As New DadosEmpresa

        ' Delivery data is filled only for versions after 3.10 that have an entrega row; otherwise
        ' DadosEntrega is an empty DadosEmpresa, never Nothing.
        If byVersao <> "1.10" And byVersao <> "2.00" And byVersao <> "3.10" Then
            If _dsnfe.Tables("entrega").Rows.Count > 0 Then

                _DadosEntrega.Nome = _drEnderEntregaNFE("xNome")
                If Not IsDBNull(_drEnderEntregaNFE("CNPJ")) Then
                    If Not String.IsNullOrWhiteSpace(_drEnderEntregaNFE("CNPJ")) Then
                        _DadosEntrega.Documento = Format(CDbl(ValNull(_drEnderEntregaNFE("CNPJ"), "**")), "00\.000\.000\/0000\-00")
                    End If
                ElseIf Not IsDBNull(_drEnderEntregaNFE("CPF")) Then
                    If Not String.IsNullOrWhiteSpace(_drEnderEntregaNFE("CPF")) Then
                        _DadosEntrega.Documento = Format(CDbl(_drEnderEntregaNFE("CPF")), "000\.000\.000\-00")
                    End If
                End If

                ' A null IE becomes a single space here, whereas the recipient's becomes an empty
                ' string.
                _DadosEntrega.IE = ValNull(_drEnderEntregaNFE("IE"), " ")

                Dim _DadosEnderecoEntrega As New DadosEndereco
                _DadosEnderecoEntrega.Endereco = String.Format("{0}, {1}", _drEnderEntregaNFE("xLGR"), _drEnderEntregaNFE("NRO"))
                If byVersao <> "1.10" And byVersao <> "2.00" Then
                    If Not IsDBNull(_drEnderEntregaNFE("xCpl")) Then
                        _DadosEnderecoEntrega.Endereco &= String.Format(" - {0}", _drEnderEntregaNFE("xCpl"))
                    End If
                End If

                _DadosEnderecoEntrega.Endereco &= String.Format(" - {0}", _drEnderEntregaNFE("xbairro"))
                _DadosEnderecoEntrega.Cidade = _drEnderEntregaNFE("xmun")
                Try
                    _DadosEnderecoEntrega.CEP = Format(CDbl(_drEnderEntregaNFE("cep")), "00\.000\-000")
                Catch ex As Exception

                End Try

                _DadosEnderecoEntrega.UF = _drEnderEntregaNFE("UF")

                _DadosEntrega.Endereco = _DadosEnderecoEntrega
            End If
        End If
        _DadosDestinatario.DadosEntrega = _DadosEntrega

        Return _DadosDestinatario
    End Function

    ''' <summary>
    ''' Builds one DadosItemNFE per prod row, in document order; each Lote comes from the first
    ''' rastro child row reached through the schema's FK_prod_rastro relation.
    ''' </summary>
    Public Function RetornaDadosItens() As List(Of DadosItemNFE)
        Dim _lsDadosItem As New List(Of DadosItemNFE)
        'Itens
        For Each drItem As DataRow In _dtItensNFE.Rows

            Dim _DadosItem As New DadosItemNFE
            _DadosItem.Codigo = drItem("cProd")
            _DadosItem.Descricao = drItem("xProd")
            _DadosItem.Unidade = drItem("uCom")
            _DadosItem.Quantidade = drItem("qCom")
            _DadosItem.Valor = drItem("vProd")

            'Lotes
            Try
                Dim drLote() = drItem.GetChildRows("FK_prod_rastro")
                ' An item with no rastro rows throws on drLote(0); the Catch leaves Lote unset.
                _DadosItem.Lote = drLote(0).Item("nLote")
            Catch ex As Exception
                'nem todo item da nota tem lote
            End Try

            _lsDadosItem.Add(_DadosItem)
        Next
        Return _lsDadosItem
    End Function

    ''' <summary>
    ''' Parsing and formatting follow the current culture; under pt-BR, "1234.50" becomes "1234,50",
    ''' then 1234.5, then "1.234,50", and converts back to 1234.5 on return.
    ''' </summary>
    Public Function RetornaValorTotal() As Double
        'Totais
        Return Format(CDbl(Replace(_dsNFE.Tables("ICMSTot").Rows(0).Item("vNF"), ".", ",")), "###,###,##0.00")
    End Function

    Public Function RetornaDadosVolume() As DadosVolumeNFE
        'Volume
        Dim _DadosVolume As New DadosVolumeNFE
        If _dsNFE.Tables("vol").Rows.Count > 0 Then
            ' Quantidade is 0 when qVol is null and keeps its default when the note has no vol
            ' row.
            _DadosVolume.Quantidade = IIf(IsDBNull(_drVolumeNFE("qVol")), 0, _drVolumeNFE("qVol"))
        End If
        Return _DadosVolume
    End Function

    ''' <summary>
    ''' Scans every infProt row, and the last row whose chNFe matches byChave wins; with no match
    ''' the returned object has empty fields. Any exception, such as missing tables or bad dates,
    ''' returns Nothing, so callers must handle both outcomes.
    ''' </summary>
    Public Function RetornaDadosProtocoloNfeXml(ByVal byXmlProtocolo As String, ByVal byChave As String) As DadosProtocoloNFE
        Try
            Dim ret As New DadosProtocoloNFE

            _dsProtNFE.Reset()
            _dsProtNFE.ReadXml(XmlReader.Create(New StringReader(byXmlProtocolo)))

            For i = 0 To _dsProtNFE.Tables("infProt").Rows.Count - 1
                If _dsProtNFE.Tables("infProt").Rows(i).Item("chNFe") = byChave Then
                    ret.Protocolo = _dsProtNFE.Tables("infProt").Rows(i).Item("nProt")
                    ret.DataHoraRecebimento = Format(CDate(_dsProtNFE.Tables("infProt").Rows(i).Item("dhRecbto")), "dd/MM/yyyy") +
                        " " + Format(CDate(_dsProtNFE.Tables("infProt").Rows(i).Item("dhRecbto")), "HH:mm:ss")
                End If
            Next
            Return ret
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module
