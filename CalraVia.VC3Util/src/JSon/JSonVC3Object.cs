/*
 * Carries one device result or status record, built from a device id and a numeric status. Both
 * constructors go through Init, which substitutes "-1" when the id is null, so ID_RT_Device is
 * never null after construction. The optional message fills Desc. Json.NET serializes the public
 * properties by default. ToString renders every field as name=value pairs, and unset string fields
 * appear empty.
 */
using System;
using System.Linq;
using System.Text;
using CalraVia.VC3Util.Configuration;

using CyneVex;
using Newtonsoft.Json; 

namespace CalraVia.VC3Util.JSon

{
    public class JSonVC3Object
    {
        public string ID_RT_Device { get; set; }
        public int Status { get; set; }
        public string Action { get; set; }
        public string Operation { get; set; }
        public string Desc { get; set; }        
        public string ContextValue { get; set; }
        public string ContextCode { get; set; }
        public string Bitmask { get; set; }
        public string ZoneArea { get; set; }        
        public string ID_Hex { get; set; }

        #region Constructors
        public JSonVC3Object(string id_rt_device, int status)
        {
            Init(id_rt_device, status);

        }

        public JSonVC3Object(string id_rt_device, int status, string msg)
        {
            Init(id_rt_device, status);
            this.Desc = msg;            
        }

        private void Init(string id_rt_device, int status)
        {
            // "-1" is the same text as JSonValues.NoID, which marks a record without a device.
            ID_RT_Device = "-1";
            if (id_rt_device != null)
            {
                ID_RT_Device = id_rt_device;
            }
            this.Status = status;
        }
        #endregion

        //======================================================================
        //------------------------ToString() override---------------------------
        //====================================================================== 
        public override string ToString()
        {
            StringBuilder builder = new StringBuilder();
            builder.Append("Id=").Append(ID_RT_Device);
            builder.Append(", Status=").Append(Status);
            builder.Append(", Action=").Append(Action);
            builder.Append(", Operation=").Append(Operation);
            builder.Append(", Desc=").Append(Desc);
            builder.Append(", ContextValue=").Append(ContextValue);
            builder.Append(", ContextCode=").Append(ContextCode);
            builder.Append(", Bitmask=").Append(Bitmask);
            builder.Append(", ZoneArea=").Append(ZoneArea);
            // ID_Hex is printed under the label AID rather than under its property name.
            builder.Append(", AID=").Append(ID_Hex);
            return builder.ToString();
        }
    }
}
