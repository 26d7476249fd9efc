/*
 * Lets the user pick a digital-signature certificate from the current user's personal store and
 * keeps its thumbprint on the Empresa, so later runs can load it without asking.
 * SelecionarNovoCertificado always shows the selection dialog and returns nothing. Selecionar
 * first looks for the saved thumbprint and falls back to the same dialog when that lookup fails. A
 * picked certificate is saved only when its subject contains eight characters of the company's
 * Cnpj, taken from index 1; otherwise Selecionar still returns it, but nothing is saved.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using WebServiceNFe.Dominio;

namespace WebServiceNFe {

    public class CertificadoDigital {

        private readonly Empresa _empresa;

        public CertificadoDigital(Empresa empresa) {
            _empresa = empresa;
        }

        public void SelecionarNovoCertificado() {

            var _Store = new X509Store("MY", StoreLocation.CurrentUser);

            _Store.Open(OpenFlags.OpenExistingOnly);

            var certs = _Store.Certificates;
            // With validOnly set to true, Find keeps only valid certificates whose key usage
            // includes digital signature, so no other certificate reaches the dialog.
            var certColecao = certs.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, true);

            X509Certificate2Collection _retCerts = X509Certificate2UI.SelectFromCollection(certColecao, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection);

            // Cancelling the dialog yields an empty collection, and the exception stops the method
            // before any thumbprint is saved.
            if (_retCerts.Count == 0) throw new Exception("Nenhum certificado selecionado");

            _Store.Close();

            // Example: Cnpj "12345678000190" gives Substring(1, 8) = "23456780". The subject must
            // contain that text at an index above 0, so a match at the very start of the subject
            // does not count.
            if (_retCerts[0].Subject.ToString().IndexOf(_empresa.Cnpj.ToString().Substring(1, 8)) > 0) {
                _empresa.SalvarCertificado(_retCerts[0].Thumbprint.ToString());
            }

        }

        public X509Certificate2 Selecionar() {

            X509Store _Store = new X509Store("MY", StoreLocation.CurrentUser);
            _Store.Open(OpenFlags.OpenExistingOnly);
            var certs = _Store.Certificates;

            X509Certificate2Collection certColecao;
            X509Certificate2Collection _retCerts;

            try {
                // A saved thumbprint skips the dialog. If no valid certificate matches it, the
                // collection is empty and _retCerts[0] throws, which sends control to the catch
                // block.
                if (_empresa.Certificado != "") {
                    certColecao = certs.Find(X509FindType.FindByThumbprint, _empresa.Certificado, true);
                    _retCerts = certColecao;
                }
                else {
                    certColecao = certs.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, true);
                    _retCerts = X509Certificate2UI.SelectFromCollection(certColecao, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection);

                    if (_retCerts.Count == 0) throw new Exception("Nenhum certificado selecionado");

                    _Store.Close();

                    if (_retCerts[0].Subject.ToString().IndexOf(_empresa.Cnpj.ToString().Substring(1, 8)) > 0) {
                        _empresa.SalvarCertificado(_retCerts[0].Thumbprint.ToString());
                    }

                }

                return _retCerts[0];

            }
            catch {

                // Any failure in the try block ends up here, including a thumbprint that finds
                // nothing or a cancelled dialog, and the dialog is shown once more; cancelling
                // this second dialog throws to the caller.
                certColecao = certs.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, true);
                _retCerts = X509Certificate2UI.SelectFromCollection(certColecao, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection);

                if (_retCerts.Count == 0) throw new Exception("Nenhum certificado selecionado");

                _Store.Close();

                if (_retCerts[0].Subject.ToString().IndexOf(_empresa.Cnpj.ToString().Substring(1, 8)) > 0) {
                    _empresa.SalvarCertificado(_retCerts[0].Thumbprint.ToString());
                }

                return _retCerts[0];
            }


        }
    }
}
