using System;
using System.Xml;
using System.Xml.Schema;
using NFSE.Controllers;

namespace NFSE.Utils
{
    /// <summary>Checks an XML file against a schema.</summary>
    public class Validar
    {
        /// <summary>True when the file at path holds no error against the schema at schemaUri.</summary>
        public bool ValidarXml(string path, string schemaUri)
        {
            bool valido = true;
            XmlReaderSettings config = new XmlReaderSettings();
            config.ValidationType = ValidationType.Schema;
            config.Schemas.Add(null, ServerController.Local(schemaUri));
            config.ValidationEventHandler += (s, e) =>
            {
                valido = false;
                Console.WriteLine(e.Message);
            };
            using (XmlReader leitor = XmlReader.Create(path, config))
                while (leitor.Read()) { }
            return valido;
        }
    }
}
