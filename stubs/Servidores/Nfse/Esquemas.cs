// Stand-in for the schema the Publica NFS-e city-hall service publishes (schema_nfse_v03.xsd), in its
// plainest working form: the messages 012 validates before sending (query by RPS, cancellation), the
// XML-DSig signature taken as it comes.
namespace Servidores.Nfse
{
    public static class Esquemas
    {
        public const string PublicaV03 = @"<?xml version=""1.0"" encoding=""UTF-8""?>
<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema"" elementFormDefault=""qualified"">
  <xs:simpleType name=""tsCnpj""><xs:restriction base=""xs:string""><xs:pattern value=""[0-9]{14}""/></xs:restriction></xs:simpleType>
  <xs:complexType name=""tcIdentificacaoRps"">
    <xs:sequence>
      <xs:element name=""Numero"" type=""xs:nonNegativeInteger""/>
      <xs:element name=""Serie"" type=""xs:string""/>
      <xs:element name=""Tipo"" type=""xs:byte""/>
    </xs:sequence>
  </xs:complexType>
  <xs:complexType name=""tcIdentificacaoPrestador"">
    <xs:sequence>
      <xs:element name=""Cnpj"" type=""tsCnpj""/>
      <xs:element name=""InscricaoMunicipal"" type=""xs:string"" minOccurs=""0""/>
    </xs:sequence>
    <xs:attribute name=""id"" type=""xs:ID""/>
  </xs:complexType>
  <xs:element name=""ConsultarNfseRpsEnvio"">
    <xs:complexType>
      <xs:sequence>
        <xs:element name=""IdentificacaoRps"" type=""tcIdentificacaoRps""/>
        <xs:element name=""Prestador"" type=""tcIdentificacaoPrestador""/>
        <xs:any namespace=""http://www.w3.org/2000/09/xmldsig#"" processContents=""skip"" minOccurs=""0""/>
      </xs:sequence>
    </xs:complexType>
  </xs:element>
  <xs:element name=""CancelarNfseEnvio"">
    <xs:complexType>
      <xs:sequence>
        <xs:element name=""Pedido"">
          <xs:complexType>
            <xs:sequence>
              <xs:element name=""InfPedidoCancelamento"">
                <xs:complexType>
                  <xs:sequence>
                    <xs:element name=""IdentificacaoNfse"">
                      <xs:complexType>
                        <xs:sequence>
                          <xs:element name=""Numero"" type=""xs:nonNegativeInteger""/>
                          <xs:element name=""Cnpj"" type=""tsCnpj""/>
                          <xs:element name=""InscricaoMunicipal"" type=""xs:string"" minOccurs=""0""/>
                          <xs:element name=""CodigoMunicipio"" type=""xs:int""/>
                        </xs:sequence>
                      </xs:complexType>
                    </xs:element>
                    <xs:element name=""CodigoCancelamento"" type=""xs:string""/>
                  </xs:sequence>
                  <xs:attribute name=""id"" type=""xs:ID""/>
                </xs:complexType>
              </xs:element>
              <xs:any namespace=""http://www.w3.org/2000/09/xmldsig#"" processContents=""skip"" minOccurs=""0""/>
            </xs:sequence>
          </xs:complexType>
        </xs:element>
      </xs:sequence>
    </xs:complexType>
  </xs:element>
</xs:schema>";
    }
}
