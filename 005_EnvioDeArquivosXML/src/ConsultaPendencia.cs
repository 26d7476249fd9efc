/*
 * Builds, signs and submits two XML queries for pending items, then turns the replies into objects
 * and database rows. The contributor query takes a state registration (IE) and writes the unsigned
 * request to the generated folder. It signs the request, sends it and parses the reply with
 * PendenciasContribuinte.PendenciasLista. The developer query takes a CNPJ and saves its signed
 * request. For each Estabelecimento in the reply with more than zero pending items, it runs the
 * contributor query on that IE, stores the row and returns the list. Both queries share
 * NomeArquivo and _ArquivoXML: each generator fills _ArquivoXML, and the caller signs it right
 * away.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BancoDeDados;
using BancoDeDados.POCO;
using System.Xml;
using System.Xml.Linq;
using EnvioDeArquivosXML.Base;
using System.IO;

namespace EnvioDeArquivosXML
{
    public class ConsultaPendencia : EnvioArquivos
    {
        /// <summary>
        /// Supplies the company record at construction and holds the table of developer pending
        /// items.
        /// </summary>
        RALTERO_Banco _jrDataBaseODBC = new RALTERO_Banco();
        /// <summary>
        /// Holds the unsigned request from the latest generator call. A nested contributor query
        /// replaces it, so it must be signed before any other query runs.
        /// </summary>
        System.Xml.XmlDocument _ArquivoXML = new System.Xml.XmlDocument();

        public ConsultaPendencia(string caminhoArquivo) : base(caminhoArquivo)
        {
            // Keeps the first company record returned, or null when there is none; no null check
            // follows here.
            _registrosEmpresa = _jrDataBaseODBC.Empresa_SelecaoRegistro("").FirstOrDefault();
        }

        #region [ CONSULTA A PENDENCIA CONTRIBUINTE ] 
        /// <summary>
        /// Writes a request shaped ConsultarPendenciasContribuinte(Versao=1.0) &gt; Mensagem &gt;
        /// IE. It always returns true, and any I/O or XML failure throws to the caller's catch.
        /// </summary>
        private bool Contribuinte_GeraArquivo(string pInscricaoEestadual)
        {
            #region CRIA PASTA NÃO EXISTIR
            if (!Directory.Exists(_caminhoPastaGerado))
            {
                Directory.CreateDirectory(_caminhoPastaGerado);
            }
            #endregion

            #region GERA XML A SER ASSINADO
            var xml = new XDocument(
            new XDeclaration("1.0", "utf-8", ""));
            xml.Add(new XElement("ConsultarPendenciasContribuinte",
            new XAttribute("Versao", "1.0")));

            xml.Element("ConsultarPendenciasContribuinte").Add(new XElement("Mensagem"));
            xml.Element("ConsultarPendenciasContribuinte").Element("Mensagem").Add(new XElement("IE", pInscricaoEestadual));
            // Path is plain concatenation, so _caminhoPastaGerado must already end with a
            // separator.
            xml.Save(_caminhoPastaGerado + NomeArquivo);

            System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
            xmlDoc.PreserveWhitespace = false;
            // Reading the LINQ tree through CreateReader turns it into the XmlDocument form that
            // AssinarArquivo takes.
            xmlDoc.Load(xml.CreateReader());
            _ArquivoXML = xmlDoc;
            #endregion

            return true;
        }
        public PendenciasContribuinte ConsultaPendenciasContribuinte(string pInscricaoEstadual)
        {
            try
            {
                PendenciasContribuinte _pendenciasContribuinte = new PendenciasContribuinte();
                // In "hhMMss", hh is the 12-hour hour, MM the month number and ss the seconds.
                NomeArquivo = "pendencias" + DateTime.Now.ToString("hhMMss") + ".xml";

                if (Contribuinte_GeraArquivo(pInscricaoEstadual))
                {
                    #region ASSINA ARQUIVO
                    System.Xml.XmlDocument _Assinado = AssinarArquivo("ConsultarPendenciasContribuinte", _ArquivoXML, "");

                    #endregion

                    #region CONSULTA DADOS CONTRIBUINTE SOFAZ
                    // The schema name travels with the signed text; a null reply falls through to
                    // return null.
                    System.Xml.XmlDocument _xmlRetorno = ConsultarPendenciasContribuinte(_Assinado.OuterXml, "blocoxconsultarpendenciascontribuinte.xsd");

                    if (_xmlRetorno != null)
                    {
                        return BancoDeDados.POCO.PendenciasContribuinte.PendenciasLista(_xmlRetorno.OuterXml);
                    }
                    #endregion
                }
                return null;

            }
            catch (Exception ex)
            {

                // Null is returned both when no reply came and on any exception; only _Erro tells
                // the two apart.
                _Erro = ex.Message;
                return null;
            }
        }
        #endregion

        #region [ CONSULTA PENDENCIAS DESENVOLVEDORES ] 

        /// <summary>
        /// Same request shape as the contributor one, but with the CNPJ. The unsigned copy is not
        /// saved to disk, and no folder is created.
        /// </summary>
        private bool DesenvolvedorPafEcf_GeraArquivo(string pCNPJ)
        {
            #region GERA XML A SER ASSINADO
            var xml = new XDocument(
            new XDeclaration("1.0", "utf-8", ""));
            xml.Add(new XElement("ConsultarPendenciasDesenvolvedorPafEcf",
            new XAttribute("Versao", "1.0")));

            xml.Element("ConsultarPendenciasDesenvolvedorPafEcf").Add(new XElement("Mensagem"));
            xml.Element("ConsultarPendenciasDesenvolvedorPafEcf").Element("Mensagem").Add(new XElement("CNPJ", pCNPJ));

            System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
            xmlDoc.PreserveWhitespace = false;
            xmlDoc.Load(xml.CreateReader());
            _ArquivoXML = xmlDoc;
            #endregion

            return true;
        }

        public List<ConsultaPendenciasDesenvolvedor> ConsultarPendenciasDesenvolvedorPafEcf(string cnpj)
        {
            // The fixed name makes each run overwrite the previous signed request file.
            NomeArquivo = "Desenvolvedor_pendencias.xml";
            List<ConsultaPendenciasDesenvolvedor> _Pendencias = new List<ConsultaPendenciasDesenvolvedor>();
            
            if (DesenvolvedorPafEcf_GeraArquivo(cnpj))
            {
                #region GRAVA ARQUIVO XML ASSINADO
                if (!Directory.Exists(_caminhoPastaAssinado))
                {
                    Directory.CreateDirectory(_caminhoPastaAssinado);
                }
                System.Xml.XmlDocument _Assinado = AssinarArquivo("ConsultarPendenciasDesenvolvedorPafEcf", _ArquivoXML, "");
                _Assinado.Save(_caminhoPastaAssinado + NomeArquivo);

                #endregion

                #region CONSULTA DADOS DESENVOLVEDOR_PAF_ECF SOFAZ
                // By this point the developer request is signed, so the nested contributor queries
                // below cannot disturb it.
                System.Xml.XmlDocument _xmlRetorno = ConsultarPendenciasDesenvolvedorPafEcf(_Assinado.OuterXml, "blocoxconsultarpendenciasdesenvolvedorpafecf.xsd");

                if (_xmlRetorno != null)
                {
                    // GetElementsByTagName matches Estabelecimento at any depth in the reply.
                    XmlNodeList _elemento = _xmlRetorno.GetElementsByTagName("Estabelecimento");
                    
                    // The table is cleared only when a reply arrived, then refilled with just the
                    // establishments that have pending items.
                    _jrDataBaseODBC.ConsultaPendenciasDesenvolvedor_LimpaTabela();
                    for (int i = 0; i < _elemento.Count; i++)
                    {
                        // This method has no try block. A missing child element or a count that
                        // Convert.ToInt16 rejects throws to the caller. Pendencias holds the
                        // nested query's result, which is null if that query failed.
                        if ( Convert.ToInt16(_elemento[i]["QuantidadePendencias"].InnerText) > 0)
                        {
                            ConsultaPendenciasDesenvolvedor _itemPendenciaDesenvolvedor = new ConsultaPendenciasDesenvolvedor()
                            {
                                Ie = _elemento[i]["IE"].InnerText,
                                NomeEmpresarial = _elemento[i]["NomeEmpresarial"].InnerText,
                                QuantidadePendencias = Convert.ToInt16(_elemento[i]["QuantidadePendencias"].InnerText),
                                Pendencias = ConsultaPendenciasContribuinte(_elemento[i]["IE"].InnerText)
                            };
                            _jrDataBaseODBC.ConsultaPendenciasDesenvolvedor_Insert(_itemPendenciaDesenvolvedor);

                            _Pendencias.Add(_itemPendenciaDesenvolvedor);
                        }
                    }
                }
                #endregion
            }
            // Empty when there was no reply or no establishment reported pending items.
            return _Pendencias;
        }

        #endregion
    }
}
