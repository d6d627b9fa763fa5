// Stand-in for Windows DPAPI protected configuration: Mono's DpapiProtectedConfigurationProvider is
// not implemented, so this provider encrypts a configuration section with Mono's ProtectedData
// (machine scope). stubs/hosts.sh registers it under the name DataProtectionConfigurationProvider
// in a copy of Mono's machine.config, used through MONO_CFG_DIR, and finds it through MONO_PATH.
using System;
using System.Configuration;
using System.Security.Cryptography;
using System.Text;
using System.Xml;

namespace DpapiStandIn
{
    public class DataProtectionConfigurationProvider : ProtectedConfigurationProvider
    {
        public override XmlNode Encrypt(XmlNode node)
        {
            byte[] cipher = ProtectedData.Protect(Encoding.UTF8.GetBytes(node.OuterXml), null, DataProtectionScope.LocalMachine);
            var document = new XmlDocument { PreserveWhitespace = true };
            document.LoadXml("<EncryptedData><CipherData><CipherValue>" + Convert.ToBase64String(cipher) + "</CipherValue></CipherData></EncryptedData>");
            return document.DocumentElement;
        }

        public override XmlNode Decrypt(XmlNode encryptedNode)
        {
            string cipher = encryptedNode.SelectSingleNode("descendant-or-self::CipherValue").InnerText;
            byte[] plain = ProtectedData.Unprotect(Convert.FromBase64String(cipher), null, DataProtectionScope.LocalMachine);
            var document = new XmlDocument { PreserveWhitespace = true };
            document.LoadXml(Encoding.UTF8.GetString(plain));
            return document.DocumentElement;
        }
    }
}
