/*
 * Holds one activity entry with a fresh GUID as its UID. SetProperties fills user, operation and
 * date from the attributes of an XML node. MachineName and Note are not read from XML and keep
 * whatever callers set.
 */
using System;
using SPF.Client.Schema.Interface;
using System.Xml;
using SPF;

namespace RENVATEC.Data
{
    public class RENVATECActivity
    {
        public string UID { get; set; }

        public string UserName { get; set; }

        public string MachineName { get; set; }

        public string Operation { get; set; }

        public DateTime OperationDate { get; set; }

        public string Note { get; set; }

        public RENVATECActivity()
        {
            UID = Guid.NewGuid().ToString();
        }

        /// <summary>
        /// An attribute missing from the node leaves its property unchanged. A null node, or one
        /// with no attribute collection, changes nothing.
        /// </summary>
        public void SetProperties(XmlNode xmlNode)
        {
            if (xmlNode == null || xmlNode.Attributes == null)
                return;

            if (xmlNode.Attributes["USER"] != null)
                UserName = xmlNode.Attributes["USER"].Value;

            if (xmlNode.Attributes["OPERATION"] != null)
                Operation = xmlNode.Attributes["OPERATION"].Value;

            if (xmlNode.Attributes["DATE"] != null)
                OperationDate = SPFDate.CreateServer(xmlNode.Attributes["DATE"].Value).ServerDate;
        }
    }
}
