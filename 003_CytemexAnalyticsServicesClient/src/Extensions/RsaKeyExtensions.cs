/*
 * Reads and writes RSA keys as RSAKeyValue XML documents with base64 element text. ToNasXmlString
 * writes Modulus and Exponent, and with private parameters also P, Q, DP, DQ, InverseQ and D.
 * FromNasXmlString parses that layout back into RSAParameters and imports them into the given RSA
 * instance. A null component is written as an empty element, and an empty element is read back as
 * null, so both methods agree on missing values.
 */
using System;
using System.Security.Cryptography;
using System.Xml;
using Cytemex.Analytics.Services.Client.Validators;
using Cytemex.Analytics.Services.Common.Models;

namespace Cytemex.Analytics.Services.Client.Extensions
{
    public static class RSAKeyExtensions
    {
        public static void FromNasXmlString(this RSA rsa, string xmlString)
        {
            Guard.ArgumentNotNull(nameof(rsa), rsa);
            Guard.ArgumentNotNullOrWhiteSpace(nameof(xmlString), xmlString);

            var parameters = new RSAParameters();

            // With XmlResolver set to null, the document cannot pull in external entities or DTDs
            // while it is being loaded.
            var xmlDoc = new XmlDocument { XmlResolver = null };
            xmlDoc.LoadXml(xmlString);

            // Only a root element named exactly RSAKeyValue is accepted. Child elements with other
            // names are skipped, and any missing component stays null in the parameters.
            if (xmlDoc.DocumentElement.Name.Equals("RSAKeyValue"))
            {
                foreach (XmlNode node in xmlDoc.DocumentElement.ChildNodes)
                {
                    switch (node.Name)
                    {
                        // Empty element text becomes null rather than an empty array, which
                        // mirrors how ToNasXmlString writes a null component.
                        case "Modulus": parameters.Modulus = (string.IsNullOrEmpty(node.InnerText) ? null : Convert.FromBase64String(node.InnerText)); break;
                        case "Exponent": parameters.Exponent = (string.IsNullOrEmpty(node.InnerText) ? null : Convert.FromBase64String(node.InnerText)); break;
                        case "P": parameters.P = (string.IsNullOrEmpty(node.InnerText) ? null : Convert.FromBase64String(node.InnerText)); break;
                        case "Q": parameters.Q = (string.IsNullOrEmpty(node.InnerText) ? null : Convert.FromBase64String(node.InnerText)); break;
                        case "DP": parameters.DP = (string.IsNullOrEmpty(node.InnerText) ? null : Convert.FromBase64String(node.InnerText)); break;
                        case "DQ": parameters.DQ = (string.IsNullOrEmpty(node.InnerText) ? null : Convert.FromBase64String(node.InnerText)); break;
                        case "InverseQ": parameters.InverseQ = (string.IsNullOrEmpty(node.InnerText) ? null : Convert.FromBase64String(node.InnerText)); break;
                        case "D": parameters.D = (string.IsNullOrEmpty(node.InnerText) ? null : Convert.FromBase64String(node.InnerText)); break;
                    }
                }
            }
            else
            {
                // A document whose root has another name is rejected before any key material
                // reaches the RSA instance.
                throw new Exception("Invalid XML RSA key.");
            }

            // The key is imported only after every child element has been read, so the RSA
            // instance is changed once, from the full parameter set.
            rsa.ImportParameters(parameters);
        }

        public static string ToNasXmlString(this RSA rsa, bool includePrivateParameters)
        {
            Guard.ArgumentNotNull(nameof(rsa), rsa);
            var p = rsa.ExportParameters(includePrivateParameters);

            // The public form holds just Modulus and Exponent. Base64 text uses only letters,
            // digits, '+', '/' and '=', so it can go into the XML without escaping.
            if (!includePrivateParameters)
            {
                return string.Format(
                    "<RSAKeyValue><Modulus>{0}</Modulus><Exponent>{1}</Exponent></RSAKeyValue>",
                    p.Modulus != null ? Convert.ToBase64String(p.Modulus) : null,
                    p.Exponent != null ? Convert.ToBase64String(p.Exponent) : null);
            }

            // string.Format writes null arguments as empty text, so any component that is not
            // exported becomes an empty element.
            return string.Format(
                "<RSAKeyValue><Modulus>{0}</Modulus><Exponent>{1}</Exponent><P>{2}</P><Q>{3}</Q><DP>{4}</DP><DQ>{5}</DQ><InverseQ>{6}</InverseQ><D>{7}</D></RSAKeyValue>",
                p.Modulus != null ? Convert.ToBase64String(p.Modulus) : null,
                p.Exponent != null ? Convert.ToBase64String(p.Exponent) : null,
                p.P != null ? Convert.ToBase64String(p.P) : null,
                p.Q != null ? Convert.ToBase64String(p.Q) : null,
                p.DP != null ? Convert.ToBase64String(p.DP) : null,
                p.DQ != null ? Convert.ToBase64String(p.DQ) : null,
                p.InverseQ != null ? Convert.ToBase64String(p.InverseQ) : null,
                p.D != null ? Convert.ToBase64String(p.D) : null);
        }
    }
}
