using System;
using System.Collections.Generic;
using System.Xml;

namespace CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos
{
    public partial class UserMessage
    {
        /// <summary>The messages shown before the operation: preMessage elements of the operation's node.</summary>
        public static List<UserMessage> PreMessagesFromXml(XmlNode operationNode)
        {
            return MessagesFromXml(operationNode, "preMessage");
        }

        /// <summary>The messages shown after the operation: postMessage elements of the operation's node.</summary>
        public static List<UserMessage> PostMessagesFromXml(XmlNode operationNode)
        {
            return MessagesFromXml(operationNode, "postMessage");
        }

        /// <summary>Each element gives the message's resource key (key), its type (type: INFO or CONFIRM, INFO when missing) and the error's key (errorKey).</summary>
        private static List<UserMessage> MessagesFromXml(XmlNode operationNode, string elementName)
        {
            var messages = new List<UserMessage>();
            foreach (XmlElement element in operationNode.SelectNodes(elementName))
            {
                string type = element.GetAttribute("type");
                messages.Add(new UserMessage
                {
                    MsgType = type.Length == 0 ? MsgType.INFO : (MsgType)Enum.Parse(typeof(MsgType), type, true),
                    MsgKey = element.GetAttribute("key"),
                    ErrorKey = element.GetAttribute("errorKey")
                });
            }
            return messages;
        }
    }
}
