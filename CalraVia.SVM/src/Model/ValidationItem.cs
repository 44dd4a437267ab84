using System;
using System.Xml;

namespace CalraVia.SVM.Model
{
    public class ValidationItem
    {
        /// <summary>
        /// XML code to validate
        /// </summary>
        public XmlDocument XmlToValidate { get; set; }

        /// <summary>
        /// Used to call the right method
        /// </summary>
        public DeviceTypeIdentifier DeviceType { get; set; }

        /// <summary>
        /// Used to return the center result
        /// </summary>
        public Guid Guid { get; set; }

    }
}
