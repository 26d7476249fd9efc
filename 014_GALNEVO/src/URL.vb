''' <summary>
''' Maps a numeric state code, an environment flag and a contingency mode to the web-service
''' addresses used for NF-e and NFC-e requests. BuscaURL is the single entry point. It fills a fresh
''' ListaUrl in one pass: when ContigenciaURL is 1 it picks a state block by Sigla, for modes 6 and
''' 7 it picks a fixed block that ignores Sigla, and it then adds three national addresses chosen by
''' Ambiente. BuscaURL keeps nothing between calls, so calls can be made in any order and each
''' returns its own value. Every address is a literal, and a field the chosen block does not touch
''' comes back Nothing, so callers must check each field they need before use.
''' </summary>
Module URL

    Private S_Url As ListaUrl

    ''' <summary>
    ''' Value type returned by BuscaURL. Every field is a String. A field that the chosen branch
    ''' never assigns comes back as Nothing, while some branches assign "" on purpose. The VB =
    ''' operator treats both as equal to "". Calling a member such as Trim or Length on a Nothing
    ''' field throws, so test with String.IsNullOrEmpty before use.
    ''' </summary>
    Structure ListaUrl
        ''' <summary>
        ''' The UrlNfe fields hold the NF-e service addresses. In normal mode they are filled for
        ''' every matched state. In contingency modes 6 and 7 they are the only fields set besides
        ''' the three national ones.
        ''' </summary>
        Public UrlNfeRecepcao As String
        ''' <summary>
        ''' In the state branches this is the result-fetch address for a submitted batch. Its path
        ''' names RetAutorizacao where UrlNfeRecepcao names Autorizacao, for example
        ''' NfeRetAutorizacao/NFeRetAutorizacao4.asmx beside NfeAutorizacao/NFeAutorizacao4.asmx on
        ''' the shared host.
        ''' </summary>
        Public UrlNfeRetRecepcao As String
        ''' <summary>
        ''' Cancellation is sent through event reception, so in most branches this holds the same
        ''' address as UrlNfeEvento.
        ''' </summary>
        Public UrlNfeCancelamento As String
        ''' <summary>
        ''' Address of the number-voiding service. Contingency mode 6 assigns "" here while mode 7
        ''' assigns a shared-host address, so an empty value is a normal result of the lookup and
        ''' not a sign that no branch ran.
        ''' </summary>
        Public UrlNfeInutilizacao As String
        ''' <summary>
        ''' Protocol-query address. Path names vary between branches (NfeConsulta4.asmx,
        ''' NFeConsultaProtocolo4, NfeConsulta4?wsdl), so code must use the stored text as it is
        ''' rather than rebuild it from a host name.
        ''' </summary>
        Public UrlNfeConsultaProtocolo As String
        ''' <summary>
        ''' Status-check address. Every state branch in normal mode and both contingency modes
        ''' assign a non-empty value here. It is Nothing only when no branch matched, that is an
        ''' unknown Sigla in mode 1 or a mode other than 1, 6 or 7.
        ''' </summary>
        Public UrlNfeStatusServico As String
        ''' <summary>
        ''' Registry-lookup address. Several blocks assign "" here (state 13 production, states 26
        ''' and 43 homologation, and both contingency modes), so test with String.IsNullOrEmpty
        ''' rather than only for Nothing.
        ''' </summary>
        Public UrlNfeConsultaCadastro As String
        ''' <summary>
        ''' Event-reception address. Each block assigns it separately from UrlNfeCancelamento, so
        ''' editing one of the two leaves the other as it was.
        ''' </summary>
        Public UrlNfeEvento As String
        ''' <summary>
        ''' Holds the numeric state code as text, for example "35". It is set only in normal mode,
        ''' so a contingency result always leaves it Nothing.
        ''' </summary>
        Public CodigoUF As String
        ''' <summary>
        ''' DownloadNFe, Distribuicao and ManifestoURL are national addresses. They are filled on
        ''' every call whatever Sigla or ContigenciaURL is, and depend only on whether Ambiente is
        ''' "1".
        ''' </summary>
        Public DownloadNFe As String
        Public Distribuicao As String
        Public ManifestoURL As String

        ''' <summary>
        ''' The NFCE fields are filled only by state branches that have an NFC-e block. For other
        ''' states, and in every contingency mode, they stay Nothing.
        ''' </summary>
        Public NFCERecepcao As String
        ''' <summary>
        ''' Result-fetch address for consumer receipts. It pairs with NFCERecepcao in the same way
        ''' UrlNfeRetRecepcao pairs with UrlNfeRecepcao.
        ''' </summary>
        Public NFCERetRecepcao As String
        ''' <summary>
        ''' As on the NF-e side, cancellation is sent to an event-reception path, for example
        ''' recepcaoevento/recepcaoevento4.asmx on the nfce shared host.
        ''' </summary>
        Public NFCECancelamento As String
        ''' <summary>
        ''' NFC-e number-voiding address. It is filled only where the state block has an NFC-e
        ''' section.
        ''' </summary>
        Public NFCEInutilizacao As String
        ''' <summary>
        ''' NFC-e protocol-query address. Its path name differs between hosts, just like the NF-e
        ''' field.
        ''' </summary>
        Public NFCEConsultaProtocolo As String
        ''' <summary>
        ''' NFC-e status-check address. It is Nothing for states 12, 16, 21 to 26, 28, 31 and 53,
        ''' for state 29 in homologation, and in every contingency mode.
        ''' </summary>
        Public NFCEStatusServico As String
        ''' <summary>
        ''' Assigned in five state blocks only. States 11, 42 and 43 assign "" in both environments,
        ''' state 35 assigns "" in production, and state 41 alone gives a real address. Every other
        ''' case leaves it Nothing.
        ''' </summary>
        Public NFCEConsultaCadastro As String
        ''' <summary>
        ''' NFC-e event-reception address. On the shared host it uses the same recepcaoevento path
        ''' as NFCECancelamento.
        ''' </summary>
        Public NFCEEvento As String
        ''' <summary>
        ''' Base address for the consumer-receipt QR code. Some values end in "?" and some do not,
        ''' and some have no scheme. Whatever builds the QR text must accept all of these forms as
        ''' stored.
        ''' </summary>
        Public NFCEQRCODE As String
        ''' <summary>
        ''' The public lookup site is stored in several forms, some with a scheme and some without,
        ''' and is not set for every state.
        ''' </summary>
        Public SiteConsulta As String
    End Structure

    ''' <summary>
    ''' Returns the service addresses for one state, environment and mode. Sigla must be the numeric
    ''' state code as a string, for example "35". Ambiente "2" means homologation. ContigenciaURL 1
    ''' is normal mode, and only that mode reads Sigla. Modes 6 and 7 return fixed addresses for all
    ''' states. Any other ContigenciaURL value returns only the three national addresses.
    ''' </summary>
    Public Function BuscaURL(Sigla As String, Ambiente As String, ContigenciaURL As Byte) As ListaUrl
        ' New on a Structure leaves every field Nothing. Each branch overwrites only what it sets,
        ' so an unmatched Sigla or mode returns a partly empty result rather than raising.
        Dim retorno As New ListaUrl

        ' The ElseIf chain below compares each Sigla against a distinct code, so the order of the
        ' branches does not change which one runs.
        If ContigenciaURL = 1 Then
            ' Sigla is compared as exact text. "11" matches, but a padded value, a letter
            ' abbreviation, an empty string or Nothing falls through every ElseIf and leaves all
            ' state fields Nothing.
            If Sigla = "11" Then '"VirtualSs"
                ' Only "2" selects homologation. Every other Ambiente value, including "" and
                ' Nothing, falls to the production block.
                If Ambiente = "2" Then  '==Homologação
                    ' The shared SEFAZ Virtual hosts are repeated literally in every state branch
                    ' that uses them and in contingency mode 7. A host change has to be applied to
                    ' each of those blocks separately.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    ' On the shared host each service sits in its own folder, followed by an .asmx
                    ' file whose name ends in 4. Here that is
                    ' NfeRetAutorizacao/NFeRetAutorizacao4.asmx on the homologation host.
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    ' Cancellation reuses the event-reception path
                    ' recepcaoevento/recepcaoevento4.asmx. UrlNfeEvento is given the same text
                    ' below.
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' State branches on the shared host fill voiding with the nfeinutilizacao
                    ' path. Contingency mode 6 assigns "" to the same field.
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    ' The shared host names the protocol query NfeConsulta/NfeConsulta4.asmx. The
                    ' contingency mode 6 hosts use NFeConsultaProtocolo4 for the same service.
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    ' The status-check path follows the same folder-then-file pattern as the other
                    ' services on this host.
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    ' The registry lookup uses the same host in homologation and production for
                    ' the states on the shared hosts.
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    ' Same text as UrlNfeCancelamento above. The two are kept as separate
                    ' literals, so an edit has to touch both.
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' The Integer 11 is converted implicitly to the string "11". This compiles
                    ' only with Option Strict Off, so turning it on breaks every CodigoUF
                    ' assignment in this function.
                    retorno.CodigoUF = 11


                    ' NFC-e uses its own shared hosts, separate from the NF-e hosts above, even
                    ' when both belong to the same virtual server.
                    retorno.NFCERecepcao = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    ' The NFC-e host is nfce-homologacao where the NF-e host is nfe-homologacao.
                    ' The path after the host is the same as for the NF-e service.
                    retorno.NFCERetRecepcao = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    ' NFC-e cancellation also goes to event reception, with the same text as
                    ' NFCEEvento below.
                    retorno.NFCECancelamento = "https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' NFC-e voiding uses the nfeinutilizacao folder on the nfce host.
                    retorno.NFCEInutilizacao = "https://nfce-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    ' NFC-e protocol query uses NfeConsulta/NfeConsulta4.asmx, as on the NF-e
                    ' side.
                    retorno.NFCEConsultaProtocolo = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    ' Assigned "" explicitly here. For states that never assign this field it is
                    ' Nothing instead.
                    retorno.NFCEConsultaCadastro = ""
                    ' Same text as NFCECancelamento above. Both must be edited together.
                    retorno.NFCEEvento = "https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' The QR and lookup addresses are state portals, not the shared service hosts.
                    ' They cannot be derived from the service addresses and must be kept per
                    ' state.
                    retorno.NFCEQRCODE = "http://www.nfce.sefin.ro.gov.br/consultanfce/consulta.jsp"
                    ' Stored without a scheme. Code that opens it as a web link has to supply http
                    ' or https itself.
                    retorno.SiteConsulta = "www.sefin.ro.gov.br/nfce/consulta"

                Else  '=Produção
                    ' The production block mirrors the homologation block with the production host
                    ' names. Keep both blocks in step when a path changes.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    ' Production swaps the host nfe-homologacao.svrs.rs.gov.br for
                    ' nfe.svrs.rs.gov.br and keeps the path, so
                    ' /ws/NfeAutorizacao/NFeAutorizacao4.asmx is the same under both hosts.
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"

                    ' Same value as in the homologation block. CodigoUF does not depend on
                    ' Ambiente for any state.
                    retorno.CodigoUF = 11

                    ' The production NFC-e host is nfce.svrs.rs.gov.br, and the path is unchanged
                    ' from homologation.
                    retorno.NFCERecepcao = "https://nfce.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://nfce.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    ' Production also assigns "" here, so for this state the field is "" in both
                    ' environments rather than Nothing.
                    retorno.NFCEConsultaCadastro = ""
                    retorno.NFCEEvento = "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' The QR base and the lookup site have the same text in both environments for
                    ' this state. Only the service hosts change with Ambiente.
                    retorno.NFCEQRCODE = "http://www.nfce.sefin.ro.gov.br/consultanfce/consulta.jsp"
                    retorno.SiteConsulta = "www.sefin.ro.gov.br/nfce/consulta"
                End If

            ElseIf Sigla = "12" Then 'Sefaz AC Virtual
                ' This branch sets NF-e fields only, so every NFCE field and SiteConsulta stay
                ' Nothing for this Sigla.
                If Ambiente = "2" Then  '==Homologação
                    ' Identical text to the NF-e homologation block of Sigla "11". On the NF-e
                    ' side the two states differ only in CodigoUF.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' With Sigla "12" and Ambiente "2", the result holds the eight shared
                    ' homologation NF-e addresses, CodigoUF "12", the three national homologation
                    ' addresses and nothing else.
                    retorno.CodigoUF = 12
                Else  '=Produção
                    ' Production uses the nfe.svrs.rs.gov.br host with the same paths as the
                    ' homologation block above.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"

                    ' The CodigoUF text equals Sigla, as it does in every state branch that
                    ' matches.
                    retorno.CodigoUF = 12
                End If
            ElseIf Sigla = "13" Then 'AM
                If Ambiente = "2" Then  '==Homologação
                    ' This state uses its own hosts, and its service paths have no .asmx suffix.
                    retorno.UrlNfeRecepcao = "https://homnfe.sefaz.am.gov.br/services2/services/NfeAutorizacao4"
                    retorno.UrlNfeRetRecepcao = "https://homnfe.sefaz.am.gov.br/services2/services/NfeRetAutorizacao4"
                    ' Cancellation points at RecepcaoEvento4, the same text that UrlNfeEvento
                    ' receives below.
                    retorno.UrlNfeCancelamento = "https://homnfe.sefaz.am.gov.br/services2/services/RecepcaoEvento4"
                    retorno.UrlNfeInutilizacao = "https://homnfe.sefaz.am.gov.br/services2/services/NfeInutilizacao4"
                    retorno.UrlNfeConsultaProtocolo = "https://homnfe.sefaz.am.gov.br/services2/services/NfeConsulta4"
                    retorno.UrlNfeStatusServico = "https://homnfe.sefaz.am.gov.br/services2/services/NfeStatusServico4"
                    ' In homologation the registry lookup is on the state host. The production
                    ' block assigns "" to this field instead.
                    retorno.UrlNfeConsultaCadastro = "https://homnfe.sefaz.am.gov.br/services2/services/cadconsultacadastro4"
                    retorno.UrlNfeEvento = "https://homnfe.sefaz.am.gov.br/services2/services/RecepcaoEvento4"
                    ' Stored as the text "13" once the number is converted to a String.
                    retorno.CodigoUF = 13

                    ' NFC-e is served from a host separate from NF-e for this state.
                    retorno.NFCERecepcao = "https://homnfce.sefaz.am.gov.br/nfce-services/services/NfeAutorizacao4"
                    retorno.NFCERetRecepcao = "https://homnfce.sefaz.am.gov.br/nfce-services/services/NfeAutorizacao4"
                    ' NFC-e cancellation uses RecepcaoEvento4 under /nfce-services/services/, the
                    ' same text as NFCEEvento.
                    retorno.NFCECancelamento = "https://homnfce.sefaz.am.gov.br/nfce-services/services/RecepcaoEvento4"
                    retorno.NFCEInutilizacao = "https://homnfce.sefaz.am.gov.br/nfce-services/services/NfeInutilizacao4"
                    retorno.NFCEConsultaProtocolo = "https://homnfce.sefaz.am.gov.br/nfce-services/services/NfeConsulta4"
                    retorno.NFCEStatusServico = "https://homnfce.sefaz.am.gov.br/nfce-services/services/NfeStatusServico4"
                    retorno.NFCEEvento = "https://homnfce.sefaz.am.gov.br/nfce-services/services/RecepcaoEvento4"
                    ' Stored without a scheme and ending in "?", so any query parameters are
                    ' appended directly to this text.
                    retorno.NFCEQRCODE = "sistemas.sefaz.am.gov.br/nfceweb/consultarNFCe.jsp?"
                    ' Stored without a scheme, and the same text in both environments for this
                    ' state.
                    retorno.SiteConsulta = "www.sefaz.am.gov.br/nfce/consulta"
                Else  '=Produção
                    ' Production uses host nfe.sefaz.am.gov.br where homologation uses
                    ' homnfe.sefaz.am.gov.br. The /services2/services/ paths are the same.
                    retorno.UrlNfeRecepcao = "https://nfe.sefaz.am.gov.br/services2/services/NfeAutorizacao4"
                    retorno.UrlNfeRetRecepcao = "https://nfe.sefaz.am.gov.br/services2/services/NfeRetAutorizacao4"
                    retorno.UrlNfeCancelamento = "https://nfe.sefaz.am.gov.br/services2/services/RecepcaoEvento4"
                    retorno.UrlNfeInutilizacao = "https://nfe.sefaz.am.gov.br/services2/services/NfeInutilizacao4"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.sefaz.am.gov.br/services2/services/cadconsultacadastro4"
                    retorno.UrlNfeStatusServico = "https://nfe.sefaz.am.gov.br/services2/services/NfeStatusServico4"
                    ' Because production assigns "" here, this state returns a registry address
                    ' only in homologation.
                    retorno.UrlNfeConsultaCadastro = ""
                    retorno.UrlNfeEvento = "https://nfe.sefaz.am.gov.br/services2/services/RecepcaoEvento4"
                    ' CodigoUF is the same in production as in homologation.
                    retorno.CodigoUF = 13

                    ' The production NFC-e host is nfce.sefaz.am.gov.br, against
                    ' homnfce.sefaz.am.gov.br in homologation.
                    retorno.NFCERecepcao = "https://nfce.sefaz.am.gov.br/nfce-services/services/NfeAutorizacao4"
                    retorno.NFCERetRecepcao = "https://nfce.sefaz.am.gov.br/nfce-services/services/NfeRetAutorizacao4"
                    retorno.NFCECancelamento = "https://nfce.sefaz.am.gov.br/nfce-services/services/RecepcaoEvento4"
                    retorno.NFCEInutilizacao = "https://nfce.sefaz.am.gov.br/nfce-services/services/NfeInutilizacao4"
                    retorno.NFCEConsultaProtocolo = "https://nfce.sefaz.am.gov.br/nfce-services/services/NfeConsulta4"
                    retorno.NFCEStatusServico = "https://nfce.sefaz.am.gov.br/nfce-services/services/NfeStatusServico4"
                    retorno.NFCEEvento = "https://nfce.sefaz.am.gov.br/nfce-services/services/RecepcaoEvento4"
                    ' Same QR base as homologation, still without a scheme and ending in "?".
                    retorno.NFCEQRCODE = "sistemas.sefaz.am.gov.br/nfceweb/consultarNFCe.jsp?"
                    retorno.SiteConsulta = "www.sefaz.am.gov.br/nfce/consulta"
                End If

            ElseIf Sigla = "15" Then 'PA
                If Ambiente = "2" Then  '==Homologação
                    ' NF-e and NFC-e both use the shared hosts here. Only the QR base is a state
                    ' address.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"


                    ' NFC-e goes to the shared nfce-homologacao host, the same NFC-e block used by
                    ' Sigla "11" homologation except that NFCEConsultaCadastro is not assigned
                    ' here and stays Nothing.
                    retorno.NFCERecepcao = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.NFCEEvento = "https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' This branch never assigns SiteConsulta, so it stays Nothing for this Sigla
                    ' in both environments.
                    retorno.NFCEQRCODE = "https://appnfc.sefa.pa.gov.br/portal-homologacao/view/consultas/nfce/nfceForm.seam?"

                    ' Each assignment sets an independent field, so setting CodigoUF after the
                    ' NFC-e block gives the same result as setting it before.
                    retorno.CodigoUF = 15


                Else  '=Produção
                    ' Production NF-e addresses are the shared nfe.svrs.rs.gov.br values.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"

                    ' Production NFC-e addresses are the shared nfce.svrs.rs.gov.br values.
                    retorno.NFCERecepcao = "https://nfce.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://nfce.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.NFCEEvento = "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' Differs from the homologation QR base only in the path segment, portal
                    ' instead of portal-homologacao. Both keep the trailing "?".
                    retorno.NFCEQRCODE = "https://appnfc.sefa.pa.gov.br/portal/view/consultas/nfce/nfceForm.seam?"

                    ' For Sigla "15" and Ambiente "1" the result has CodigoUF "15", shared
                    ' production NF-e and NFC-e hosts, this QR base, and SiteConsulta Nothing.
                    retorno.CodigoUF = 15
                End If

            ElseIf Sigla = "16" Then 'USA SEFAZ VIRTUAL DO RIO GRANDE DO SUL
                ' This branch sets NF-e fields only, so the NFC-e fields stay Nothing for this
                ' Sigla.
                If Ambiente = "2" Then  '==Homologação
                    ' Same shared homologation NF-e text as Sigla "12". Only CodigoUF tells the
                    ' two results apart.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' NFC-e fields, the QR base and SiteConsulta stay Nothing in this homologation
                    ' result.
                    retorno.CodigoUF = 16


                Else  '=Produção
                    ' Production uses the shared nfe.svrs.rs.gov.br host with unchanged paths.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "16" is the only state-specific value this production block sets.
                    retorno.CodigoUF = 16
                End If
            ElseIf Sigla = "17" Then 'TO
                ' NF-e and NFC-e both go to the shared hosts, while the QR and lookup addresses
                ' point at the state portal.
                If Ambiente = "2" Then  '==Homologação

                    ' The NF-e addresses are the shared homologation values, and this block also
                    ' fills the NFC-e section below.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF is set between the NF-e and NFC-e assignments. The fields are
                    ' independent, so placing it there changes nothing.
                    retorno.CodigoUF = 17


                    ' NFC-e homologation addresses on the shared nfce-homologacao host.
                    retorno.NFCERecepcao = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.NFCEEvento = "https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' This QR base has no trailing "?", unlike several other states.
                    retorno.NFCEQRCODE = "http://homologacao.sefaz.to.gov.br/nfce/qrcode"
                    ' Unlike many states, this lookup site is stored with an http scheme and ends
                    ' at a .jsf page.
                    retorno.SiteConsulta = "http://homologacao.sefaz.to.gov.br/nfce/consulta.jsf"


                Else  '=Produção

                    ' Production NF-e addresses are the shared nfe.svrs.rs.gov.br values.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"


                    ' Production NFC-e addresses are the shared nfce.svrs.rs.gov.br values.
                    retorno.NFCERecepcao = "https://nfce.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://nfce.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.NFCEEvento = vbTab & "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' The production QR base is on the www host where homologation uses the
                    ' homologacao host. Both use http and have no trailing "?".
                    retorno.NFCEQRCODE = "http://www.sefaz.to.gov.br/nfce/qrcode"
                    ' Production lookup site with an http scheme, on the same www host as the QR
                    ' base.
                    retorno.SiteConsulta = "http://www.sefaz.to.gov.br/nfce/consulta"
                    ' With Sigla "17" and Ambiente "1" the result carries both NF-e and NFC-e
                    ' production addresses, CodigoUF "17" and the production national addresses.
                    retorno.CodigoUF = 17
                End If
            ElseIf Sigla = "21" Then 'MA SEFAZ Virtual
                ' This branch sets NF-e fields only, so the NFC-e fields stay Nothing for this
                ' Sigla.
                If Ambiente = "2" Then  '==Homologação
                    ' Same shared homologation NF-e block as states 12 and 16.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' The Integer 21 becomes the text "21", so comparing CodigoUF with the Sigla
                    ' passed in gives equality.
                    retorno.CodigoUF = 21


                Else  '=Produção
                    ' Production NF-e addresses are on the shared host. No NFC-e field is touched.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"

                    ' Same CodigoUF in both environments.
                    retorno.CodigoUF = 21
                End If
            ElseIf Sigla = "22" Then
                ' This branch sets NF-e fields only, so the NFC-e fields stay Nothing for this
                ' Sigla.
                If Ambiente = "2" Then  '==Homologação
                    ' Same shared homologation NF-e block as the other NF-e-only states.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "22" is set in homologation the same way it is set in production
                    ' below.
                    retorno.CodigoUF = 22
                Else  '=Produção
                    ' Production NF-e addresses are on the shared host.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"

                    ' With Sigla "22" and any Ambiente other than "2", this block runs and the
                    ' NFC-e fields stay Nothing.
                    retorno.CodigoUF = 22
                End If
            ElseIf Sigla = "23" Then 'CE SEFAZ VIRTUAL do RIo Grande do Sul
                ' This branch sets NF-e fields only, so the NFC-e fields stay Nothing for this
                ' Sigla.
                If Ambiente = "2" Then  '==Homologação
                    ' Same shared homologation NF-e block as states 12, 16, 21 and 22.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "23" is set at the end of the homologation block.
                    retorno.CodigoUF = 23
                Else  '=Produção
                    ' Production NF-e addresses are on the shared host.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "23" is set at the end of the production block as well.
                    retorno.CodigoUF = 23
                End If
            ElseIf Sigla = "24" Then
                ' This branch sets NF-e fields only, so the NFC-e fields stay Nothing for this
                ' Sigla.
                If Ambiente = "2" Then  '==Homologação
                    ' Same shared homologation NF-e block as the other NF-e-only shared-host
                    ' states.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "24" for homologation.
                    retorno.CodigoUF = 24
                Else  '=Produção
                    ' Production NF-e addresses are on the shared host.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "24" for production.
                    retorno.CodigoUF = 24
                End If
            ElseIf Sigla = "25" Then 'PB Sefaz VIrtual
                ' This branch sets NF-e fields only, so the NFC-e fields stay Nothing for this
                ' Sigla.
                If Ambiente = "2" Then  '==Homologação
                    ' Same shared homologation NF-e block as the other NF-e-only shared-host
                    ' states.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "25" for homologation.
                    retorno.CodigoUF = 25
                Else  '=Produção
                    ' Production NF-e addresses are on the shared host.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "25" for production.
                    retorno.CodigoUF = 25
                End If
            ElseIf Sigla = "26" Then 'PE
                ' This state uses its own hosts, and this branch fills NF-e fields only.
                If Ambiente = "2" Then  '==Homologação
                    ' Paths sit under /nfe-service/services/ and use the NFe prefix with no
                    ' extension, for example NFeAutorizacao4.
                    retorno.UrlNfeRecepcao = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NFeAutorizacao4"
                    retorno.UrlNfeRetRecepcao = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NFeRetAutorizacao4"
                    ' Cancellation points at NFeRecepcaoEvento4, the same text that UrlNfeEvento
                    ' receives below.
                    retorno.UrlNfeCancelamento = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NFeRecepcaoEvento4"
                    retorno.UrlNfeInutilizacao = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NFeInutilizacao4"
                    ' The "?wsdl" query string is stored as part of the address. Code that appends
                    ' to these values cannot assume the text ends at the path.
                    retorno.UrlNfeConsultaProtocolo = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NFeConsultaProtocolo4?wsdl"
                    ' The status-check address has no ?wsdl, unlike the protocol query just above.
                    retorno.UrlNfeStatusServico = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NFeStatusServico4"
                    ' The registry lookup has no address in this environment, so a caller must
                    ' check for "" before sending.
                    retorno.UrlNfeConsultaCadastro = ""
                    ' Event reception, with the same text as UrlNfeCancelamento.
                    retorno.UrlNfeEvento = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NFeRecepcaoEvento4"
                    ' CodigoUF "26" for homologation.
                    retorno.CodigoUF = 26
                Else  '=Produção
                    ' Production uses host nfe.sefaz.pe.gov.br where homologation uses
                    ' nfehomolog.sefaz.pe.gov.br. The paths are the same.
                    retorno.UrlNfeRecepcao = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NFeAutorizacao4"
                    retorno.UrlNfeRetRecepcao = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NFeRetAutorizacao4"
                    retorno.UrlNfeCancelamento = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NFeRecepcaoEvento4"
                    retorno.UrlNfeInutilizacao = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NFeInutilizacao4"
                    ' The production protocol query keeps the same ?wsdl suffix as in
                    ' homologation, while the other production addresses in this block have none.
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NFeConsultaProtocolo4?wsdl"
                    retorno.UrlNfeStatusServico = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NFeStatusServico4"
                    retorno.UrlNfeConsultaCadastro = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NFeConsultaProtocolo4"
                    retorno.UrlNfeEvento = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NFeRecepcaoEvento4"
                    ' CodigoUF "26" for production.
                    retorno.CodigoUF = 26
                End If
            ElseIf Sigla = "27" Then 'AL SEFAZ Virtual do RIO GRANDE DO SUL
                ' NF-e and NFC-e both use the shared hosts, while the QR and lookup addresses are
                ' state portals.
                If Ambiente = "2" Then  '==Homologação
                    ' Shared homologation NF-e addresses. This block also fills NFC-e below.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF is assigned here and again at the end of the block with the same
                    ' value, so the result is "27".
                    retorno.CodigoUF = 27

                    ' NFC-e homologation addresses on the shared nfce-homologacao host.
                    retorno.NFCERecepcao = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.NFCEEvento = "https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' This QR base has no trailing "?".
                    retorno.NFCEQRCODE = "http://nfce.sefaz.al.gov.br/QRCode/consultarNFCe.jsp"
                    ' Lookup site stored with an http scheme.
                    retorno.SiteConsulta = "http://www.sefaz.al.gov.br/nfce/consulta"
                    retorno.CodigoUF = 27
                Else  '=Produção
                    ' Production NF-e addresses are on the shared host.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"


                    ' CodigoUF "27" for production.
                    retorno.CodigoUF = 27

                    ' Production NFC-e addresses are on the shared nfce host.
                    retorno.NFCERecepcao = "https://nfce.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://nfce.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.NFCEEvento = vbTab & "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' Same QR base as homologation, http with no trailing "?".
                    retorno.NFCEQRCODE = "http://nfce.sefaz.al.gov.br/QRCode/consultarNFCe.jsp"
                    retorno.SiteConsulta = "http://www.sefaz.al.gov.br/nfce/consulta "
                End If


            ElseIf Sigla = "28" Then 'SE  "OUTRO"
                ' This branch sets NF-e fields only, so the NFC-e fields stay Nothing for this
                ' Sigla.
                If Ambiente = "2" Then  '==Homologação

                    ' Shared homologation NF-e addresses. No NFC-e field is assigned for this
                    ' state.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "28" for homologation.
                    retorno.CodigoUF = 28
                Else  '=Produção
                    ' Production NF-e addresses are on the shared host.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"

                    retorno.UrlNfeEvento = "https://nfe.sefazvirtual.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "28" for production.
                    retorno.CodigoUF = 28
                End If
            ElseIf Sigla = "29" Then 'Bahia
                ' NF-e uses the state's own hosts. NFC-e fields are assigned only in the
                ' production block, so in homologation they stay Nothing.
                If Ambiente = "2" Then  '==Homologação
                    ' The homologation host is hnfe.sefaz.ba.gov.br, with each service under
                    ' /webservices/ in a folder named after it.
                    retorno.UrlNfeRecepcao = "https://hnfe.sefaz.ba.gov.br/webservices/NfeAutorizacao/NfeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://hnfe.sefaz.ba.gov.br/webservices/NfeRetAutorizacao/NfeRetAutorizacao4.asmx"
                    ' Cancellation uses the NFeRecepcaoEvento4 folder and file, the same text that
                    ' UrlNfeEvento receives below.
                    retorno.UrlNfeCancelamento = "https://hnfe.sefaz.ba.gov.br/webservices/NFeRecepcaoEvento4/NFeRecepcaoEvento4.asmx"
                    ' Voiding and the registry lookup both sit in the nfenw folder, while the
                    ' other services each have their own folder.
                    retorno.UrlNfeInutilizacao = "https://hnfe.sefaz.ba.gov.br/webservices/nfenw/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://hnfe.sefaz.ba.gov.br/webservices/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://hnfe.sefaz.ba.gov.br/webservices/NfeStatusServico/NfeStatusServico4.asmx"
                    ' Registry lookup in the nfenw folder, with CadConsultaCadastro4.asmx in mixed
                    ' case.
                    retorno.UrlNfeConsultaCadastro = "https://hnfe.sefaz.ba.gov.br/webservices/nfenw/CadConsultaCadastro4.asmx"
                    retorno.UrlNfeEvento = "https://hnfe.sefaz.ba.gov.br/webservices/NFeRecepcaoEvento4/NFeRecepcaoEvento4.asmx"
                    ' CodigoUF "29" for homologation.
                    retorno.CodigoUF = 29
                Else  '=Produção
                    ' Production uses host nfe.sefaz.ba.gov.br, with paths identical to
                    ' homologation.
                    retorno.UrlNfeRecepcao = "https://nfe.sefaz.ba.gov.br/webservices/NfeAutorizacao/NfeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.sefaz.ba.gov.br/webservices/NfeRetAutorizacao/NfeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.sefaz.ba.gov.br/webservices/NFeRecepcaoEvento4/NFeRecepcaoEvento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.sefaz.ba.gov.br/webservices/nfenw/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.sefaz.ba.gov.br/webservices/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.sefaz.ba.gov.br/webservices/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://nfe.sefaz.ba.gov.br/webservices/nfenw/CadConsultaCadastro4.asmx"
                    ' Event reception, with the same text as UrlNfeCancelamento.
                    retorno.UrlNfeEvento = "https://nfe.sefaz.ba.gov.br/webservices/NFeRecepcaoEvento4/NFeRecepcaoEvento4.asmx"

                    ' In production, NFC-e goes to the shared hosts while NF-e stays on the state
                    ' hosts above.
                    retorno.NFCERecepcao = "https://nfce.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://nfce.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.NFCEEvento = vbTab & "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' The QR base is an http .aspx page with no trailing "?".
                    retorno.NFCEQRCODE = "http://nfe.sefaz.ba.gov.br/servicos/nfce/qrcode.aspx"
                    ' The lookup site is stored without a scheme.
                    retorno.SiteConsulta = "www.sefaz.ba.gov.br/nfce/consulta"
                    ' With Sigla "29" and Ambiente "2" the result has NF-e fields and CodigoUF
                    ' "29", but every NFC-e field, the QR base and SiteConsulta are Nothing. With
                    ' "1" all of them are filled.
                    retorno.CodigoUF = 29
                End If
            ElseIf Sigla = "31" Then
                ' This state uses its own hosts, and this branch fills NF-e fields only.
                If Ambiente = "2" Then  '==Homologação
                    ' The homologation host is hnfe.fazenda.mg.gov.br. Paths sit under
                    ' /nfe2/services/ with no extension.
                    retorno.UrlNfeRecepcao = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NFeAutorizacao4"
                    retorno.UrlNfeRetRecepcao = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NFeRetAutorizacao4"
                    ' Cancellation uses RecepcaoEvento4, the same as UrlNfeEvento below.
                    retorno.UrlNfeCancelamento = "https://hnfe.fazenda.mg.gov.br/nfe2/services/RecepcaoEvento4"
                    retorno.UrlNfeInutilizacao = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NFeInutilizacao4"
                    retorno.UrlNfeConsultaProtocolo = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NFeConsulta4"
                    retorno.UrlNfeStatusServico = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NFeStatusServico4"
                    ' The registry path is all lowercase, cadconsultacadastro4, while the other
                    ' services here use mixed case.
                    retorno.UrlNfeConsultaCadastro = "https://hnfe.fazenda.mg.gov.br/nfe2/services/cadconsultacadastro4"
                    retorno.UrlNfeEvento = "https://hnfe.fazenda.mg.gov.br/nfe2/services/RecepcaoEvento4"
                    ' CodigoUF "31" for homologation.
                    retorno.CodigoUF = 31
                Else  '=Produção
                    ' Production uses host nfe.fazenda.mg.gov.br with the same /nfe2/services/
                    ' paths.
                    retorno.UrlNfeRecepcao = "https://nfe.fazenda.mg.gov.br/nfe2/services/NFeAutorizacao4"
                    retorno.UrlNfeRetRecepcao = "https://nfe.fazenda.mg.gov.br/nfe2/services/NFeRetAutorizacao4"
                    retorno.UrlNfeCancelamento = "https://nfe.fazenda.mg.gov.br/nfe2/services/RecepcaoEvento4"
                    retorno.UrlNfeInutilizacao = "https://nfe.fazenda.mg.gov.br/nfe2/services/NFeInutilizacao4"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.fazenda.mg.gov.br/nfe2/services/NFeConsulta4"
                    retorno.UrlNfeStatusServico = "https://nfe.fazenda.mg.gov.br/nfe2/services/NFeStatusServico4"
                    retorno.UrlNfeConsultaCadastro = "https://nfe.fazenda.mg.gov.br/nfe2/services/cadconsultacadastro4"
                    retorno.UrlNfeEvento = "https://nfe.fazenda.mg.gov.br/nfe2/services/RecepcaoEvento4"
                    ' CodigoUF "31" for production. No NFC-e field is assigned for this state.
                    retorno.CodigoUF = 31
                End If
            ElseIf Sigla = "32" Then 'ES
                If Ambiente = "2" Then  '==Homologação

                    ' NF-e and NFC-e both use the shared hosts, while the QR and lookup addresses
                    ' are state portals.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"

                    ' NFC-e homologation addresses on the shared nfce-homologacao host.
                    retorno.NFCERecepcao = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.NFCEEvento = "https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"


                    ' This homologation QR base ends in "/" rather than "?", on the
                    ' homologacao.sefaz.es.gov.br host.
                    retorno.NFCEQRCODE = "http://homologacao.sefaz.es.gov.br/ConsultaNFCe/"
                    ' The lookup site is stored without a scheme and is the same in both
                    ' environments.
                    retorno.SiteConsulta = "www.sefaz.es.gov.br/nfce/consulta"


                    'Codigo IBGE ES = 32
                    retorno.CodigoUF = 32

                Else  '=Produção

                    ' Production NF-e addresses are on the shared host.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "32" for production.
                    retorno.CodigoUF = 32

                    ' Production NFC-e addresses are on the shared nfce host.
                    retorno.NFCERecepcao = "https://nfce.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://nfce.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.NFCEEvento = vbTab & "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' The production QR base is on the app.sefaz.es.gov.br host and also ends in
                    ' "/".
                    retorno.NFCEQRCODE = "http://app.sefaz.es.gov.br/ConsultaNFCe/"
                    retorno.SiteConsulta = "www.sefaz.es.gov.br/nfce/consulta"
                End If
            ElseIf Sigla = "33" Then 'RJ SEFAZ VIRTUAL do RIO GRNDE DO SUL
                If Ambiente = "2" Then  '==Homologação
                    ' NF-e and NFC-e both use the shared hosts here. The QR base ends in "?" in
                    ' both environments.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"

                    ' NFC-e homologation addresses on the shared nfce-homologacao host.
                    retorno.NFCERecepcao = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.NFCEEvento = "https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' The QR base is on the www4 host with http, and it is the same text in both
                    ' environments.
                    retorno.NFCEQRCODE = "http://www4.fazenda.rj.gov.br/consultaNFCe/QRCode?"
                    ' The lookup site is stored without a scheme.
                    retorno.SiteConsulta = "www.fazenda.rj.gov.br/nfce/consulta"
                    ' CodigoUF "33" for homologation.
                    retorno.CodigoUF = 33
                Else  '=Produção
                    ' Production NF-e addresses are on the shared host.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "33" is set before the NFC-e section in production. The order has
                    ' no effect.
                    retorno.CodigoUF = 33

                    ' Production NFC-e addresses are on the shared nfce host.
                    retorno.NFCERecepcao = "https://nfce.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://nfce.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.NFCEEvento = vbTab & "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEQRCODE = "http://www4.fazenda.rj.gov.br/consultaNFCe/QRCode?"
                    retorno.SiteConsulta = "www.fazenda.rj.gov.br/nfce/consulta"

                End If
            ElseIf Sigla = "35" Then 'SP
                If Ambiente = "2" Then  '==Homologação
                    ' This state uses its own hosts for NF-e and separate hosts for NFC-e. The
                    ' NFC-e path names differ in case and wording from the NF-e ones, so they
                    ' cannot be derived from each other.
                    retorno.UrlNfeRecepcao = "https://homologacao.nfe.fazenda.sp.gov.br/ws/nfeautorizacao4.asmx"
                    ' The NF-e files sit directly under /ws/ with all-lowercase names and no
                    ' service folder, for example nferetautorizacao4.asmx.
                    retorno.UrlNfeRetRecepcao = "https://homologacao.nfe.fazenda.sp.gov.br/ws/nferetautorizacao4.asmx"
                    ' Cancellation uses nferecepcaoevento4.asmx, the same text as UrlNfeEvento
                    ' below.
                    retorno.UrlNfeCancelamento = "https://homologacao.nfe.fazenda.sp.gov.br/ws/nferecepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://homologacao.nfe.fazenda.sp.gov.br/ws/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://homologacao.nfe.fazenda.sp.gov.br/ws/nfeconsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://homologacao.nfe.fazenda.sp.gov.br/ws/nfestatusservico4.asmx"
                    ' The registry lookup is on the state's own homologation host.
                    retorno.UrlNfeConsultaCadastro = "https://homologacao.nfe.fazenda.sp.gov.br/ws/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://homologacao.nfe.fazenda.sp.gov.br/ws/nferecepcaoevento4.asmx"

                    ' The NFC-e host is homologacao.nfce.fazenda.sp.gov.br, and its file names are
                    ' in mixed case, for example NFeAutorizacao4.asmx.
                    retorno.NFCERecepcao = "https://homologacao.nfce.fazenda.sp.gov.br/ws/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://homologacao.nfce.fazenda.sp.gov.br/ws/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://homologacao.nfce.fazenda.sp.gov.br/ws/NFeRecepcaoEvento4.asmx"
                    retorno.NFCEInutilizacao = "https://homologacao.nfce.fazenda.sp.gov.br/ws/NFeInutilizacao4.asmx"
                    ' The NFC-e protocol query is named NFeConsultaProtocolo4.asmx, while the NF-e
                    ' field above uses nfeconsulta4.asmx.
                    retorno.NFCEConsultaProtocolo = "https://homologacao.nfce.fazenda.sp.gov.br/ws/NFeConsultaProtocolo4.asmx"
                    retorno.NFCEStatusServico = "https://homologacao.nfce.fazenda.sp.gov.br/ws/NFeStatusServico4.asmx"
                    retorno.NFCEEvento = "https://homologacao.nfce.fazenda.sp.gov.br/ws/NFeRecepcaoEvento4.asmx"
                    ' The QR base ends in "?", so any query parameters are appended directly.
                    retorno.NFCEQRCODE = "https://www.homologacao.nfce.fazenda.sp.gov.br/NFCeConsultaPublica/Paginas/ConsultaQRCode.aspx?"
                    ' The lookup site carries an https scheme. It is the QR base with the page
                    ' path removed.
                    retorno.SiteConsulta = "https://www.homologacao.nfce.fazenda.sp.gov.br/NFCeConsultaPublica"
                    ' CodigoUF "35" for homologation.
                    retorno.CodigoUF = 35

                Else  '=Produção
                    ' Production uses host nfe.fazenda.sp.gov.br, against
                    ' homologacao.nfe.fazenda.sp.gov.br. The file names are the same.
                    retorno.UrlNfeRecepcao = "https://nfe.fazenda.sp.gov.br/ws/nfeautorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.fazenda.sp.gov.br/ws/nferetautorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.fazenda.sp.gov.br/ws/nferecepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.fazenda.sp.gov.br/ws/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.fazenda.sp.gov.br/ws/nfeconsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.fazenda.sp.gov.br/ws/nfestatusservico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://nfe.fazenda.sp.gov.br/ws/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.fazenda.sp.gov.br/ws/nferecepcaoevento4.asmx"

                    ' The production NFC-e host is nfce.fazenda.sp.gov.br.
                    retorno.NFCERecepcao = "https://nfce.fazenda.sp.gov.br/ws/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = vbTab & "https://nfce.fazenda.sp.gov.br/ws/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce.fazenda.sp.gov.br/ws/NFeRecepcaoEvento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce.fazenda.sp.gov.br/ws/NFeInutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce.fazenda.sp.gov.br/ws/NFeConsultaProtocolo4.asmx"
                    retorno.NFCEStatusServico = vbTab & "https://nfce.fazenda.sp.gov.br/ws/NFeStatusServico4.asmx"
                    ' Production assigns "" here while homologation never assigns this field, so
                    ' it is "" or Nothing depending on Ambiente.
                    retorno.NFCEConsultaCadastro = ""
                    retorno.NFCEEvento = "https://nfce.fazenda.sp.gov.br/ws/NFeRecepcaoEvento4.asmx"
                    ' The production QR base uses a /qrcode? path, which differs from the
                    ' homologation ConsultaQRCode.aspx? page. Both end in "?".
                    retorno.NFCEQRCODE = "https://www.nfce.fazenda.sp.gov.br/qrcode?"
                    retorno.SiteConsulta = "https://www.nfce.fazenda.sp.gov.br/NFCeConsultaPublica"
                    ' For Sigla "35" and Ambiente "1", CodigoUF becomes "35", with the state NF-e
                    ' and NFC-e hosts and production national addresses.
                    retorno.CodigoUF = 35
                End If
            ElseIf Sigla = "41" Then  'Sefa Parana
                If Ambiente = "2" Then  '==Homologação
                    ' In homologation every address carries "?wsdl". In production none of them
                    ' do, and both forms are stored exactly as given.
                    retorno.UrlNfeRecepcao = "https://homologacao.nfe.sefa.pr.gov.br/nfe/NFeAutorizacao4?wsdl"
                    retorno.UrlNfeRetRecepcao = "https://homologacao.nfe.sefa.pr.gov.br/nfe/NFeRetAutorizacao4?wsdl"
                    retorno.UrlNfeCancelamento = "https://homologacao.nfe.sefa.pr.gov.br/nfe/NFeRecepcaoEvento4?wsdl"
                    retorno.UrlNfeInutilizacao = "https://homologacao.nfe.sefa.pr.gov.br/nfe/NFeInutilizacao4?wsdl"
                    retorno.UrlNfeConsultaProtocolo = "https://homologacao.nfe.sefa.pr.gov.br/nfe/NFeConsultaProtocolo4?wsdl"
                    retorno.UrlNfeStatusServico = "https://homologacao.nfe.sefa.pr.gov.br/nfe/NFeStatusServico4?wsdl"
                    retorno.UrlNfeConsultaCadastro = "https://homologacao.nfe.sefa.pr.gov.br/nfe/CadConsultaCadastro4?wsdl"
                    retorno.UrlNfeEvento = "https://homologacao.nfe.sefa.pr.gov.br/nfe/NFeRecepcaoEvento4?wsdl"
                    retorno.CodigoUF = 41

                    ' The NFC-e host is homologacao.nfce.sefa.pr.gov.br under /nfce/. These
                    ' addresses have no ?wsdl, unlike the NF-e homologation values above.
                    retorno.NFCERecepcao = "https://homologacao.nfce.sefa.pr.gov.br/nfce/NFeAutorizacao4"
                    retorno.NFCERetRecepcao = "https://homologacao.nfce.sefa.pr.gov.br/nfce/NFeRetAutorizacao4"
                    retorno.NFCECancelamento = "https://homologacao.nfce.sefa.pr.gov.br/nfce/NFeRecepcaoEvento4"
                    retorno.NFCEInutilizacao = "https://homologacao.nfce.sefa.pr.gov.br/nfce/NFeInutilizacao4"
                    retorno.NFCEConsultaProtocolo = "https://homologacao.nfce.sefa.pr.gov.br/nfce/NFeConsultaProtocolo4"
                    retorno.NFCEStatusServico = "https://homologacao.nfce.sefa.pr.gov.br/nfce/NFeStatusServico4"
                    ' This state is one of the few that gives NFCEConsultaCadastro a real address.
                    retorno.NFCEConsultaCadastro = "https://homologacao.nfce.sefa.pr.gov.br/nfce/CadConsultaCadastro4"
                    retorno.NFCEEvento = "https://homologacao.nfce.sefa.pr.gov.br/nfce/NFeRecepcaoEvento4"
                    ' The QR base is the same in both environments, with http and a trailing "?".
                    retorno.NFCEQRCODE = "http://www.fazenda.pr.gov.br/nfce/qrcode?"
                    ' The lookup site is just the site root with an http scheme.
                    retorno.SiteConsulta = "http://www.fazenda.pr.gov.br"

                Else  '=Produção
                    ' Production uses host nfe.sefa.pr.gov.br under /nfe/, and its addresses carry
                    ' no ?wsdl.
                    retorno.UrlNfeRecepcao = "https://nfe.sefa.pr.gov.br/nfe/NFeAutorizacao4"
                    retorno.UrlNfeRetRecepcao = "https://nfe.sefa.pr.gov.br/nfe/NFeRetAutorizacao4"
                    retorno.UrlNfeCancelamento = "https://nfe.sefa.pr.gov.br/nfe/NFeRecepcaoEvento4"
                    retorno.UrlNfeInutilizacao = "https://nfe.sefa.pr.gov.br/nfe/NFeInutilizacao4"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.sefa.pr.gov.br/nfe/NFeConsulta4"
                    retorno.UrlNfeStatusServico = "https://nfe.sefa.pr.gov.br/nfe/NFeStatusServico4"
                    ' The registry lookup is on the state's production host.
                    retorno.UrlNfeConsultaCadastro = "https://nfe.sefa.pr.gov.br/nfe/CadConsultaCadastro4"
                    retorno.UrlNfeEvento = "https://nfe.sefa.pr.gov.br/nfe/NFeRecepcaoEvento4"
                    ' CodigoUF "41" for production.
                    retorno.CodigoUF = 41

                    ' The production NFC-e host is nfce.sefa.pr.gov.br.
                    retorno.NFCERecepcao = "https://nfce.sefa.pr.gov.br/nfce/NFeAutorizacao4"
                    retorno.NFCERetRecepcao = "https://nfce.sefa.pr.gov.br/nfce/NFeRetAutorizacao4"
                    retorno.NFCECancelamento = "https://nfce.sefa.pr.gov.br/nfce/NFeRecepcaoEvento4"
                    retorno.NFCEInutilizacao = "https://nfce.sefa.pr.gov.br/nfce/NFeInutilizacao4"
                    retorno.NFCEConsultaProtocolo = "https://nfce.sefa.pr.gov.br/nfce/NFeConsultaProtocolo4"
                    retorno.NFCEStatusServico = "https://nfce.sefa.pr.gov.br/nfce/NFeStatusServico4"
                    ' Production also fills the NFC-e registry lookup, so this state returns a
                    ' real address here in both environments.
                    retorno.NFCEConsultaCadastro = "https://nfce.sefa.pr.gov.br/nfce/CadConsultaCadastro4"
                    retorno.NFCEEvento = "https://nfce.sefa.pr.gov.br/nfce/NFeRecepcaoEvento4"
                    ' Same QR base as homologation.
                    retorno.NFCEQRCODE = "http://www.fazenda.pr.gov.br/nfce/qrcode?"
                    retorno.SiteConsulta = "http://www.fazenda.pr.gov.br"
                End If
            ElseIf Sigla = "42" Then 'SANTA CATARINA 
                If Ambiente = "2" Then  '==Homologação
                    ' NF-e and NFC-e both use the shared hosts. Here the QR base and the lookup
                    ' site hold the same address.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx" '2017
                    ' Shared homologation NF-e addresses.
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "42" for homologation.
                    retorno.CodigoUF = 42

                    ' NFC-e homologation addresses on the shared nfce-homologacao host.
                    retorno.NFCERecepcao = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    ' Assigned "" explicitly, so this field is "" rather than Nothing for this
                    ' state.
                    retorno.NFCEConsultaCadastro = ""
                    retorno.NFCEEvento = "https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' The QR base has https and no trailing "?", on the hom.sat.sef.sc.gov.br
                    ' host.
                    retorno.NFCEQRCODE = "https://hom.sat.sef.sc.gov.br/nfce/consulta"
                    retorno.SiteConsulta = "https://hom.sat.sef.sc.gov.br/nfce/consulta"
                Else '=Produção
                    ' Production NF-e addresses are on the shared host.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "42" for production.
                    retorno.CodigoUF = 42

                    ' Production NFC-e addresses are on the shared nfce host.
                    retorno.NFCERecepcao = "https://nfce.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://nfce.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.NFCEConsultaCadastro = ""
                    retorno.NFCEEvento = "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' The production QR base is on sat.sef.sc.gov.br and is again identical to
                    ' SiteConsulta.
                    retorno.NFCEQRCODE = "https://sat.sef.sc.gov.br/nfce/consulta"
                    retorno.SiteConsulta = "https://sat.sef.sc.gov.br/nfce/consulta"
                End If
            ElseIf Sigla = "43" Then 'RS
                If Ambiente = "2" Then  '==Homologação
                    ' This state uses its own hosts, not the shared SEFAZ Virtual ones, for both
                    ' NF-e and NFC-e.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    ' In homologation this state has no registry address, so the field is "".
                    retorno.UrlNfeConsultaCadastro = ""
                    retorno.UrlNfeEvento = "https://nfe-homologacao.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "43" for homologation.
                    retorno.CodigoUF = 43

                    ' The NFC-e homologation host is nfce-homologacao.sefazrs.rs.gov.br, and the
                    ' path layout matches the NF-e host.
                    retorno.NFCERecepcao = "https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce-homologacao.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce-homologacao.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.NFCEConsultaCadastro = ""
                    retorno.NFCEEvento = "https://nfce-homologacao.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' The QR base is an https .aspx page with no "?", and it is the same in both
                    ' environments.
                    retorno.NFCEQRCODE = "https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx"
                    retorno.SiteConsulta = "www.sefaz.rs.gov.br/nfce/consulta"
                Else  '=Produção

                    ' Production uses host nfe.sefazrs.rs.gov.br, and the paths are unchanged from
                    ' homologation.
                    retorno.UrlNfeRecepcao = "https://nfe.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    ' The production registry lookup is on a separate cad.sefazrs.rs.gov.br host,
                    ' not the nfe host.
                    retorno.UrlNfeConsultaCadastro = "https://cad.sefazrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "43" for production.
                    retorno.CodigoUF = 43

                    ' The production NFC-e host is nfce.sefazrs.rs.gov.br.
                    retorno.NFCERecepcao = "https://nfce.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.NFCERetRecepcao = "https://nfce.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.NFCECancelamento = "https://nfce.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.NFCEInutilizacao = "https://nfce.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.NFCEConsultaProtocolo = "https://nfce.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.NFCEStatusServico = "https://nfce.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.NFCEConsultaCadastro = ""
                    retorno.NFCEEvento = "https://nfce.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' Same QR base as homologation.
                    retorno.NFCEQRCODE = "https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx"
                    retorno.SiteConsulta = "www.sefaz.rs.gov.br/nfce/consulta"
                End If
            ElseIf Sigla = "50" Then 'Mato Grosso do Sul
                If Ambiente = "2" Then  '==Homologação
                    ' This state uses its own hosts, and its NF-e and NFC-e addresses are on
                    ' different hosts.
                    retorno.UrlNfeRecepcao = "https://homologacao.nfe.ms.gov.br/ws/NFeAutorizacao4"
                    ' Paths sit under /ws/ with the NFe prefix and no extension, for example
                    ' NFeRetAutorizacao4.
                    retorno.UrlNfeRetRecepcao = "https://homologacao.nfe.ms.gov.br/ws/NFeRetAutorizacao4"
                    retorno.UrlNfeCancelamento = "https://homologacao.nfe.ms.gov.br/ws/NFeRecepcaoEvento4"
                    retorno.UrlNfeInutilizacao = "https://homologacao.nfe.ms.gov.br/ws/NFeInutilizacao4"
                    ' The protocol query is named NFeConsultaProtocolo4 on this host.
                    retorno.UrlNfeConsultaProtocolo = "https://homologacao.nfe.ms.gov.br/ws/NFeConsultaProtocolo4"

                    retorno.UrlNfeStatusServico = "https://hom.nfe.sefaz.ms.gov.br/ws/NFeStatusServico4"
                    ' The registry lookup is on the state homologation host.
                    retorno.UrlNfeConsultaCadastro = "https://homologacao.nfe.ms.gov.br/ws/CadConsultaCadastro4"
                    retorno.UrlNfeEvento = "https://homologacao.nfe.ms.gov.br/ws/NFeRecepcaoEvento4"
                    ' CodigoUF "50" for homologation.
                    retorno.CodigoUF = 50

                    ' The NFC-e homologation host is hom.nfce.sefaz.ms.gov.br, with the same path
                    ' names as NF-e.
                    retorno.NFCERecepcao = "https://hom.nfce.sefaz.ms.gov.br/ws/NFeAutorizacao4"
                    retorno.NFCERetRecepcao = "https://hom.nfce.sefaz.ms.gov.br/ws/NFeRetAutorizacao4"
                    retorno.NFCECancelamento = "https://hom.nfce.sefaz.ms.gov.br/ws/NFeRecepcaoEvento4"
                    retorno.NFCEInutilizacao = "https://hom.nfce.sefaz.ms.gov.br/ws/NFeInutilizacao4"
                    retorno.NFCEConsultaProtocolo = "https://hom.nfce.sefaz.ms.gov.br/ws/NFeConsultaProtocolo4"
                    retorno.NFCEStatusServico = "https://hom.nfce.sefaz.ms.gov.br/ws/NFeStatusServico4"
                    retorno.NFCEEvento = "https://hom.nfce.sefaz.ms.gov.br/ws/NFeRecepcaoEvento4"
                    ' The QR base uses http, ends in "?", and is the same in both environments.
                    retorno.NFCEQRCODE = "http://www.dfe.ms.gov.br/nfce/qrcode?"
                    ' The lookup site is stored without a scheme.
                    retorno.SiteConsulta = "www.dfe.ms.gov.br/nfce/consulta"

                Else  '=Produção
                    ' The production host nfe.fazenda.ms.gov.br differs from the homologation host
                    ' by more than a prefix, so one cannot be derived from the other.
                    retorno.UrlNfeRecepcao = "https://nfe.fazenda.ms.gov.br/ws/NFeAutorizacao4"
                    retorno.UrlNfeRetRecepcao = "https://nfe.fazenda.ms.gov.br/ws/NFeRetAutorizacao4"
                    retorno.UrlNfeCancelamento = "https://nfe.fazenda.ms.gov.br/ws/NFeRecepcaoEvento4"
                    retorno.UrlNfeInutilizacao = "https://nfe.fazenda.ms.gov.br/ws/NFeInutilizacao4"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.fazenda.ms.gov.br/ws/NFeConsultaProtocolo4"
                    retorno.UrlNfeStatusServico = "https://nfe.fazenda.ms.gov.br/ws/NFeStatusServico4"
                    retorno.UrlNfeConsultaCadastro = "https://nfe.fazenda.ms.gov.br/ws/CadConsultaCadastro4"
                    retorno.UrlNfeEvento = "https://nfe.fazenda.ms.gov.br/ws/NFeRecepcaoEvento4"
                    ' CodigoUF "50" for production.
                    retorno.CodigoUF = 50

                    ' The production NFC-e host is nfce.sefaz.ms.gov.br.
                    retorno.NFCERecepcao = "https://nfce.sefaz.ms.gov.br/ws/NFeAutorizacao4"
                    retorno.NFCERetRecepcao = "https://nfce.sefaz.ms.gov.br/ws/NFeRetAutorizacao4"
                    retorno.NFCECancelamento = "https://nfce.sefaz.ms.gov.br/ws/NFeRecepcaoEvento4"
                    retorno.NFCEInutilizacao = "https://nfce.sefaz.ms.gov.br/ws/NFeInutilizacao4"
                    retorno.NFCEConsultaProtocolo = "https://nfce.sefaz.ms.gov.br/ws/NFeConsultaProtocolo4"
                    retorno.NFCEStatusServico = "https://nfce.sefaz.ms.gov.br/ws/NFeStatusServico4"
                    retorno.NFCEEvento = "https://nfce.sefaz.ms.gov.br/ws/NFeRecepcaoEvento4"
                    ' Same QR base as homologation.
                    retorno.NFCEQRCODE = "http://www.dfe.ms.gov.br/nfce/qrcode?"
                    retorno.SiteConsulta = "www.dfe.ms.gov.br/nfce/consulta"
                End If
            ElseIf Sigla = "51" Then '"MT"
                If Ambiente = "2" Then  '==Homologação
                    ' NF-e addresses here carry "?wsdl" and the NFC-e ones do not. Both forms are
                    ' stored exactly as given.
                    retorno.UrlNfeRecepcao = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeAutorizacao4?wsdl"
                    ' Paths sit under /nfews/v2/services/, with ?wsdl on each NF-e homologation
                    ' address.
                    retorno.UrlNfeRetRecepcao = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeRetAutorizacao4?wsdl"
                    retorno.UrlNfeCancelamento = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/RecepcaoEvento4?wsdl"
                    retorno.UrlNfeInutilizacao = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeInutilizacao4?wsdl"
                    retorno.UrlNfeConsultaProtocolo = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeConsulta4?wsdl"
                    retorno.UrlNfeStatusServico = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeStatusServico4?wsdl"
                    retorno.UrlNfeConsultaCadastro = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/CadConsultaCadastro4?wsdl"
                    retorno.UrlNfeEvento = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/RecepcaoEvento4?wsdl"
                    ' CodigoUF "51" for homologation.
                    retorno.CodigoUF = 51

                    ' NFC-e homologation paths sit under /nfcews/services/ on the same host as
                    ' NF-e homologation.
                    retorno.NFCERecepcao = "https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeAutorizacao4"
                    retorno.NFCERetRecepcao = "https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeRetAutorizacao4"
                    retorno.NFCECancelamento = "https://homologacao.sefaz.mt.gov.br/nfcews/services/RecepcaoEvento4"
                    retorno.NFCEInutilizacao = "https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeRetAutorizacao4"
                    retorno.NFCEConsultaProtocolo = "https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeConsulta4"
                    retorno.NFCEStatusServico = "https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeStatusServico4"
                    retorno.NFCEEvento = "https://homologacao.sefaz.mt.gov.br/nfcews/services/RecepcaoEvento4"
                    ' The homologation QR base is on the homologacao host, while SiteConsulta
                    ' below is on www even in homologation.
                    retorno.NFCEQRCODE = "http://homologacao.sefaz.mt.gov.br/nfce/consultanfce"
                    ' The lookup site has an http scheme and the same text in both environments.
                    retorno.SiteConsulta = "http://www.sefaz.mt.gov.br/nfce/consultanfce"
                Else  '=Produção
                    ' Production uses host nfe.sefaz.mt.gov.br with the same v2 paths and ?wsdl.
                    retorno.UrlNfeRecepcao = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeAutorizacao4?wsdl"
                    retorno.UrlNfeRetRecepcao = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeRetAutorizacao4?wsdl"
                    retorno.UrlNfeCancelamento = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/RecepcaoEvento4?wsdl"
                    retorno.UrlNfeInutilizacao = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeInutilizacao4?wsdl"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeConsulta4?wsdl"
                    retorno.UrlNfeStatusServico = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeStatusServico4?wsdl"
                    retorno.UrlNfeConsultaCadastro = "https://nfe.fazenda.ms.gov.br/producao/services2/CadConsultaCadastro4"
                    retorno.UrlNfeEvento = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/RecepcaoEvento4?wsdl"
                    ' CodigoUF "51" for production.
                    retorno.CodigoUF = 51

                    ' The production NFC-e host is nfce.sefaz.mt.gov.br under /nfcews/services/.
                    retorno.NFCERecepcao = "https://nfce.sefaz.mt.gov.br/nfcews/services/NfeAutorizacao4"
                    retorno.NFCERetRecepcao = "https://nfce.sefaz.mt.gov.br/nfcews/services/NfeRetAutorizacao4"
                    retorno.NFCECancelamento = "https://nfce.sefaz.mt.gov.br/nfcews/services/RecepcaoEvento4"
                    retorno.NFCEInutilizacao = "https://nfce.sefaz.mt.gov.br/nfcews/services/NfeInutilizacao4"
                    retorno.NFCEConsultaProtocolo = "https://nfce.sefaz.mt.gov.br/nfcews/services/NfeConsulta4"
                    retorno.NFCEStatusServico = "https://nfce.sefaz.mt.gov.br/nfcews/services/NfeStatusServico4"
                    retorno.NFCEEvento = "https://nfce.sefaz.mt.gov.br/nfcews/services/RecepcaoEvento4"
                    ' In production the QR base and SiteConsulta are identical text.
                    retorno.NFCEQRCODE = "http://www.sefaz.mt.gov.br/nfce/consultanfce"
                    retorno.SiteConsulta = "http://www.sefaz.mt.gov.br/nfce/consultanfce"
                End If
            ElseIf Sigla = "52" Then 'GO
                If Ambiente = "2" Then  '==Homologação
                    ' NFC-e requests go to the same host and service paths as NF-e for this state.
                    retorno.UrlNfeRecepcao = "https://homolog.sefaz.go.gov.br/nfe/services/NFeAutorizacao4?wsdl"
                    ' Every homologation NF-e address here ends in ?wsdl.
                    retorno.UrlNfeRetRecepcao = "https://homolog.sefaz.go.gov.br/nfe/services/NFeRetAutorizacao4?wsdl"
                    retorno.UrlNfeCancelamento = "https://homolog.sefaz.go.gov.br/nfe/services/NFeRecepcaoEvento4?wsdl"
                    retorno.UrlNfeInutilizacao = "https://homolog.sefaz.go.gov.br/nfe/services/NFeInutilizacao4?wsdl"
                    retorno.UrlNfeConsultaProtocolo = "https://homolog.sefaz.go.gov.br/nfe/services/NFeConsultaProtocolo4?wsdl"
                    retorno.UrlNfeStatusServico = "https://homolog.sefaz.go.gov.br/nfe/services/NFeStatusServico4?wsdl"
                    ' The registry lookup is on the state homologation host, with ?wsdl.
                    retorno.UrlNfeConsultaCadastro = "https://homolog.sefaz.go.gov.br/nfe/services/CadConsultaCadastro4?wsdl"
                    retorno.UrlNfeEvento = "https://homolog.sefaz.go.gov.br/nfe/services/NFeRecepcaoEvento4?wsdl"
                    ' CodigoUF "52" for homologation.
                    retorno.CodigoUF = 52

                    ' The NFC-e values repeat NF-e literals rather than referring to them, so
                    ' changing an NF-e address does not change these.
                    retorno.NFCERecepcao = "https://homolog.sefaz.go.gov.br/nfe/services/NFeAutorizacao4?wsdl"
                    retorno.NFCERetRecepcao = "https://homolog.sefaz.go.gov.br/nfe/services/NFeRetAutorizacao4?wsdl"
                    retorno.NFCECancelamento = "https://homolog.sefaz.go.gov.br/nfe/services/NFeRecepcaoEvento4?wsdl"
                    retorno.NFCEInutilizacao = "https://homolog.sefaz.go.gov.br/nfe/services/NFeInutilizacao4?wsdl"
                    retorno.NFCEConsultaProtocolo = "https://homolog.sefaz.go.gov.br/nfe/services/CadConsultaCadastro4?wsdl"
                    retorno.NFCEStatusServico = "https://homolog.sefaz.go.gov.br/nfe/services/NFeStatusServico4?wsdl"
                    retorno.NFCEEvento = "https://homolog.sefaz.go.gov.br/nfe/services/NFeRecepcaoEvento4?wsdl"
                    ' The QR base points at a danfeNFCe page with http and no "?".
                    retorno.NFCEQRCODE = "http://homolog.sefaz.go.gov.br/nfeweb/sites/nfce/danfeNFCe"
                    ' The lookup site is stored without a scheme and is the same in both
                    ' environments.
                    retorno.SiteConsulta = "www.sefaz.go.gov.br/nfce/consulta"

                Else  '=Produção
                    ' Production uses host nfe.sefaz.go.gov.br, against homolog.sefaz.go.gov.br.
                    ' The paths and ?wsdl are the same.
                    retorno.UrlNfeRecepcao = "https://nfe.sefaz.go.gov.br/nfe/services/NFeAutorizacao4?wsdl"
                    retorno.UrlNfeRetRecepcao = vbTab & "https://nfe.sefaz.go.gov.br/nfe/services/NFeRetAutorizacao4?wsdl"
                    retorno.UrlNfeCancelamento = "https://nfe.sefaz.go.gov.br/nfe/services/NFeRecepcaoEvento4?wsdl"
                    retorno.UrlNfeInutilizacao = "https://nfe.sefaz.go.gov.br/nfe/services/NFeInutilizacao4?wsdl"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.sefaz.go.gov.br/nfe/services/NFeConsultaProtocolo4?wsdl"
                    retorno.UrlNfeStatusServico = "https://nfe.sefaz.go.gov.br/nfe/services/NFeStatusServico4?wsdl"
                    retorno.UrlNfeConsultaCadastro = "https://nfe.sefaz.go.gov.br/nfe/services/CadConsultaCadastro4?wsdl"
                    retorno.UrlNfeEvento = "https://nfe.sefaz.go.gov.br/nfe/services/NFeRecepcaoEvento4?wsdl"
                    ' CodigoUF "52" for production.
                    retorno.CodigoUF = 52

                    ' Production NFC-e addresses repeat the NF-e production literals.
                    retorno.NFCERecepcao = "https://nfe.sefaz.go.gov.br/nfe/services/NFeAutorizacao4?wsdl"
                    retorno.NFCERetRecepcao = "https://nfe.sefaz.go.gov.br/nfe/services/NFeRetAutorizacao4?wsdl"
                    retorno.NFCECancelamento = "https://nfe.sefaz.go.gov.br/nfe/services/NFeRecepcaoEvento4?wsdl"
                    retorno.NFCEInutilizacao = "https://nfe.sefaz.go.gov.br/nfe/services/NFeInutilizacao4?wsdl"
                    retorno.NFCEConsultaProtocolo = "https://nfe.sefaz.go.gov.br/nfe/services/CadConsultaCadastro4?wsdl"
                    retorno.NFCEStatusServico = "https://nfe.sefaz.go.gov.br/nfe/services/NFeStatusServico4?wsdl"
                    retorno.NFCEEvento = "https://nfe.sefaz.go.gov.br/nfe/services/NFeRecepcaoEvento4?wsdl"
                    ' The production QR base is on the nfe.sefaz.go.gov.br host.
                    retorno.NFCEQRCODE = "http://nfe.sefaz.go.gov.br/nfeweb/sites/nfce/danfeNFCe"
                    retorno.SiteConsulta = "www.sefaz.go.gov.br/nfce/consulta"
                End If
            ElseIf Sigla = "53" Then 'DF 53
                If Ambiente = "2" Then  '==Homologação
                    ' This branch sets NF-e fields only, so the NFC-e fields stay Nothing for this
                    ' Sigla.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    ' Shared homologation NF-e addresses, the same block as the other NF-e-only
                    ' shared-host states.
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' CodigoUF "53" for homologation.
                    retorno.CodigoUF = 53
                Else  '=Produção
                    ' Production NF-e addresses are on the shared host.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    retorno.UrlNfeConsultaCadastro = "https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx"
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    ' This is the last state branch. For any Sigla not listed, mode 1 ends here
                    ' with only the national fields filled below.
                    retorno.CodigoUF = 53
                End If
            End If
        Else  'CONTIGENCIA 
            ' The contingency modes do not look at Sigla. Every state gets the same addresses, and
            ' CodigoUF and all NFC-e fields stay Nothing.
            If ContigenciaURL = 6 Then    'SVC-RS
                If Ambiente = "2" Then
                    ' Contingency hosts repeat the service name as both folder and file, for
                    ' example NFeRecepcaoEvento4/NFeRecepcaoEvento4.asmx on
                    ' hom.svc.fazenda.gov.br.
                    retorno.UrlNfeCancelamento = "https://hom.svc.fazenda.gov.br/NFeRecepcaoEvento4/NFeRecepcaoEvento4.asmx"
                    ' Here the protocol query is named NFeConsultaProtocolo4, not NfeConsulta4 as
                    ' on the shared state host.
                    retorno.UrlNfeConsultaProtocolo = "https://hom.svc.fazenda.gov.br/NFeConsultaProtocolo4/NFeConsultaProtocolo4.asmx"
                    ' Number voiding has no address in this mode, so a voiding request must check
                    ' for "" before sending.
                    retorno.UrlNfeInutilizacao = ""
                    ' Authorization address on the homologation contingency host.
                    retorno.UrlNfeRecepcao = "https://hom.svc.fazenda.gov.br/NFeAutorizacao4/NFeAutorizacao4.asmx"
                    ' Result-fetch address, with the same folder-then-file pattern.
                    retorno.UrlNfeRetRecepcao = "https://hom.svc.fazenda.gov.br/NFeRetAutorizacao4/NFeRetAutorizacao4.asmx"
                    ' Status-check address on the homologation contingency host.
                    retorno.UrlNfeStatusServico = "https://hom.svc.fazenda.gov.br/NFeStatusServico4/NFeStatusServico4.asmx"
                    ' The registry lookup is empty in this mode in both environments.
                    retorno.UrlNfeConsultaCadastro = ""
                    ' Event reception, with the same text as UrlNfeCancelamento above.
                    retorno.UrlNfeEvento = "https://hom.svc.fazenda.gov.br/NFeRecepcaoEvento4/NFeRecepcaoEvento4.asmx"
                Else
                    retorno.UrlNfeCancelamento = "https://www.svc.fazenda.gov.br/NFeRecepcaoEvento4/NFeRecepcaoEvento4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://www.svc.fazenda.gov.br/NFeConsultaProtocolo4/NFeConsultaProtocolo4.asmx"
                    ' Voiding is "" in production as well as in homologation.
                    retorno.UrlNfeInutilizacao = ""
                    ' For example, Sigla "35", Ambiente "1" and mode 6 give this authorization
                    ' address, voiding "", CodigoUF Nothing and the production national addresses,
                    ' whatever state was passed.
                    retorno.UrlNfeRecepcao = "https://www.svc.fazenda.gov.br/NFeAutorizacao4/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://www.svc.fazenda.gov.br/NFeRetAutorizacao4/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeStatusServico = "https://www.svc.fazenda.gov.br/NFeStatusServico4/NFeStatusServico4.asmx"
                    ' The registry lookup is "" in both environments for this mode.
                    retorno.UrlNfeConsultaCadastro = ""
                    ' Production event reception, with the same text as cancellation.
                    retorno.UrlNfeEvento = "https://www.svc.fazenda.gov.br/NFeRecepcaoEvento4/NFeRecepcaoEvento4.asmx"

                End If
            ElseIf ContigenciaURL = 7 Then
                ' Mode 7 returns the same shared-host NF-e addresses that several states use in
                ' normal mode, including voiding, but with no registry lookup. Any ContigenciaURL
                ' other than 1, 6 or 7, such as 0 or 2, matches no branch and leaves every state
                ' field Nothing.
                If Ambiente = "2" Then
                    ' Mode 7 homologation NF-e text matches the shared-host state homologation
                    ' blocks, except for the registry lookup.
                    retorno.UrlNfeRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    ' Mode 7 assigns "" here even though state branches on the same host assign
                    ' the cad.svrs address.
                    retorno.UrlNfeConsultaCadastro = ""
                    retorno.UrlNfeEvento = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                Else
                    ' Mode 7 production uses the shared nfe.svrs.rs.gov.br host.
                    retorno.UrlNfeRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx"
                    retorno.UrlNfeRetRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                    retorno.UrlNfeCancelamento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                    retorno.UrlNfeInutilizacao = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx"
                    retorno.UrlNfeConsultaProtocolo = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx"
                    retorno.UrlNfeStatusServico = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx"
                    ' The production registry lookup is also "" in this mode.
                    retorno.UrlNfeConsultaCadastro = ""
                    retorno.UrlNfeEvento = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx"
                End If
            End If
        End If

        ' This check selects production only for "1", while the state branches select homologation
        ' only for "2". An Ambiente that is neither gets production state addresses but
        ' homologation national addresses, so callers should pass exactly "1" or "2".
        If Ambiente = "1" Then
            ' The national download, distribution and manifest addresses are the same for every
            ' Sigla and every contingency mode.
            retorno.DownloadNFe = "https://www.nfe.fazenda.gov.br/NfeDownloadNF/NfeDownloadNF.asmx"
            retorno.Distribuicao = "https://www1.nfe.fazenda.gov.br/NFeDistribuicaoDFe/NFeDistribuicaoDFe.asmx"
            ' The national event-reception address, separate from any state UrlNfeEvento.
            retorno.ManifestoURL = "https://www.nfe.fazenda.gov.br/NFeRecepcaoEvento4/NFeRecepcaoEvento4.asmx"
        Else
            ' For example, Sigla "43" with Ambiente "" and mode 1 gets the production host
            ' nfe.sefazrs.rs.gov.br from the state block but this homologation download address.
            retorno.DownloadNFe = "https://hom.nfe.fazenda.gov.br/NfeDownloadNF/NfeDownloadNF.asmx"
            ' The homologation distribution address is on the same hom host as the other two.
            retorno.Distribuicao = "https://hom.nfe.fazenda.gov.br/NFeDistribuicaoDFe/NFeDistribuicaoDFe.asmx"
            ' The homologation national event-reception address.
            retorno.ManifestoURL = "https://hom.nfe.fazenda.gov.br/NFeRecepcaoEvento4/NFeRecepcaoEvento4.asmx"
        End If

        ' ListaUrl is a Structure, so the caller receives a copy. Changing a field in the returned
        ' value does not affect later calls.
        Return retorno
    End Function

End Module
