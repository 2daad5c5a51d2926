/*
 * Posts an XML envelope over HTTP, optionally with a client certificate and a SOAPAction header,
 * then parses the reply and returns the first element with the requested tag name. A missing
 * element or a caught exception is returned as a built node of that same name, holding an xMotivo
 * child with the message.
 */
using System;
using System.IO;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace FenvaRa
{

   public class HttpWeb
    {       

        public static XmlNode ResponseNode(XmlDocument Envelope, string NodeResponse, string URLRequest, string URLAction, X509Certificate2 Cert)
        {
            try
            {
                byte[] byteArray = Encoding.UTF8.GetBytes(Envelope.OuterXml);
                HttpWebRequest webRequest = (HttpWebRequest)WebRequest.Create(URLRequest);
                webRequest.ContentType = "text/xml;charset=utf-8";
                webRequest.Method = "POST";
                webRequest.Accept = "text/xml";
                // ContentLength must be the UTF-8 byte count, not the string length: for example,
                // "ã" is one character but two bytes, so the character count would understate the
                // body.
                webRequest.ContentLength = byteArray.Length;
                if (Cert != null)
                {
                    webRequest.ClientCertificates.Add(Cert);
                    webRequest.PreAuthenticate = true;
                }
                if (URLAction != null)
                {
                    webRequest.Headers.Add("SOAPAction", URLAction);
                }
                webRequest.GetRequestStream().Write(byteArray, 0, byteArray.Length);
                StreamReader Reader = new StreamReader(((HttpWebResponse)webRequest.GetResponse()).GetResponseStream());
                string soapResult = Reader.ReadToEnd();
                Reader.Close();
                XmlDocument Documento = new XmlDocument();
                // A null resolver stops the parser from fetching external DTDs or entities that
                // the response refers to.
                Documento.XmlResolver = null;
                Documento.LoadXml(soapResult);
                // The XmlNodeList indexer returns null when the list is empty, so an absent
                // element reaches the else branch below instead of throwing.
                XmlNode Retorno = Documento.GetElementsByTagName(NodeResponse)[0];
                if (Retorno != null)
                {
                    return Retorno;
                }
                else
                {
                    XElement root = new XElement(NodeResponse, new XElement("xMotivo", "Retorno.: " + NodeResponse + ", não encontrado."));
                    return new XmlDocument().ReadNode(root.CreateReader());
                }
            }
            catch (Exception ex)
            {
                XElement root = new XElement(NodeResponse, new XElement("xMotivo", "Problema encontrado.: " + ex.Message));
                return new XmlDocument().ReadNode(root.CreateReader());
            }
        }
    }
}
