using System;
using System.Net;
using System.Security;
using System.Security.Cryptography;
using System.Text;
using System.Xml;

namespace Obsaza.Utility
{
    /// <summary>
    /// The engine's sign-in. requestToken asks the service for a token with the user's id and
    /// password, the same requesttoken call the programs' ServerAPI makes, at the gateway the last
    /// sign-in gave or else at the portal. When the service grants one, tokenString holds it and
    /// serviceGatewayURL, the relay URLs, etagString and maxBackupPC hold the rest of its answer;
    /// status is the service's status, "999" when no answer came.
    /// </summary>
    public class AAA
    {
        public bool isPrivate;
        public string userID = "";
        public string userPassword = "";
        public string servicePortalURL = "";
        public string serviceGatewayURL = "";
        public string sequenceID = "";
        public string stringProgKey = "";
        public string userLanguage = "";
        public string lastTokenString = "";
        public string stringManufacturer = "";
        public string stringSystemSerialNumber = "";
        public string stringUUID = "";
        public string stringProductName = "";
        public string eth0MACAddress = "";
        public string tokenString = "";
        public string infoRelayURL = "";
        public string fileRelayURL = "";
        public string webRelayURL = "";
        public string etagString = "";
        public string maxBackupPC = "";
        public string status = "";

        public void requestToken()
        {
            tokenString = "";
            status = "999";
            try
            {
                string passwordHash;
                using (MD5 md5 = MD5.Create())
                    passwordHash = BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(userPassword.ToLower()))).Replace("-", "").ToLower();
                string request = "<requesttoken><userid>" + SecurityElement.Escape(userID) + "</userid><password>" + passwordHash
                    + "</password><otp></otp><language>" + SecurityElement.Escape(userLanguage) + "</language></requesttoken>";
                XmlDocument reply = new XmlDocument();
                using (WebClient wc = new WebClient { Encoding = Encoding.UTF8 })
                    reply.LoadXml(wc.UploadString((serviceGatewayURL != "" ? serviceGatewayURL : servicePortalURL) + "/member/requesttoken/", request));
                XmlElement answer = reply.DocumentElement;
                status = answer["status"].InnerText;
                if (status != "0") return;
                serviceGatewayURL = answer["servicegateway"].InnerText;
                infoRelayURL = answer["inforelay"].InnerText;
                fileRelayURL = answer["filerelay"].InnerText;
                webRelayURL = answer["webrelay"].InnerText;
                etagString = answer["scrip"].InnerText;
                maxBackupPC = answer["maxbackuppc"].InnerText;
                tokenString = answer["token"].InnerText;
            }
            catch
            {
            }
        }
    }
}
