using System;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Design;
using Nit.Pelsario.ByteArrayEditor;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Description of the Message object sent to the serial interface
	/// </summary>
	[Guid("C40CE55A-8AAA-4ba3-B54A-513C102C4645")]
	public class Message:IMessage,IParse, ICustomTypeDescriptor
	{
		#region OPERATION_TYPE

		/// <summary>
		/// enumerator to rapresent the type of message
		/// </summary>
		[Guid("A8CC193F-F7D8-45c3-A5DD-D0D2D506FC2F")]
		public enum Type
		{
			/// <summary>
			/// Command message
			/// </summary>
			Execute = EXECUTE,
			/// <summary>
			/// Ask message
			/// </summary>
			Ask = ASK,
			/// <summary>
			/// Response message
			/// </summary>
			Response = RESPONSE,
		}
		/// <summary>
		/// command FieldFT value
		/// </summary>
		[DispId(16)]
		public const byte EXECUTE = 0x7D;	// 125
		/// <summary>
		/// ask/response FieldFT value
		/// </summary>
		[DispId(17)]
		public const byte ASK = 0x7E;		// 126
		/// <summary>
		/// ask/response FieldFT value
		/// </summary>
		[DispId(17)]
		public const byte RESPONSE = 0x7F;	// 127
		#endregion
		[ComVisible(false)]
		private PropertyDescriptorCollection pds = null;

		#region MESSAGE FIELDS

		/// <summary>
		/// FT field
		/// </summary>
		[DispId(10)]
		[Category("Message fields")]
		[System.ComponentModel.TypeConverter(typeof(ByteArrayEditor.ByteConverter))]
		public byte FieldFT
		{
			get {return fieldFT;} 
			set 
			{
				fieldFT = value;
				CalculateFCS();
			}
		}
		[ComVisible(false)]                     
		private byte fieldFT;

		/// <summary>
		/// FC field
		/// </summary>
		[DispId(11)]
		[Category("Message fields")]
		[Editor(typeof(ByteArrayEditor.ByteArrayEditor), typeof(UITypeEditor))]
		public byte[] FieldFC
		{
			get {return fieldFC;} 
			set 
			{
				fieldFC = value;
				CalculateFCS();
			}
		}
		[ComVisible(false)]                     
		private byte[] fieldFC;

		/// <summary>
		/// PD field
		/// </summary>
		[DispId(12)]
		[Category("Message fields")]
		[Editor(typeof(ByteArrayEditor.ByteArrayEditor), typeof(UITypeEditor))]
		public byte[] FieldPD
		{
			get {return fieldPD;} 
			set 
			{
				fieldPD = value;
				CalculateFCS();
			}
		}
		[ComVisible(false)]                     
		private byte[] fieldPD;

		/// <summary>
		/// INFO field
		/// </summary>
		[DispId(13)]
		[Category("Message fields")]
		[Editor(typeof(ByteArrayEditor.ByteArrayEditor), typeof(UITypeEditor))]
		public virtual byte[] FieldINFO
		{
			get {return fieldINFO;} 
			set 
			{
				fieldINFO = value;
				CalculateFCS();
			}
		}
		[ComVisible(false)]                     
		private byte[] fieldINFO;

		/// <summary>
		/// FCS field
		/// </summary>
		[DispId(14)]
		[Category("Message fields")]
		[Editor(typeof(ByteArrayEditor.ByteArrayEditor), typeof(UITypeEditor))]
		[ReadOnly(true)]
		public byte[] FieldFCS
		{
			get
			{
				return fieldFCS;
				
			}
			set
			{
				fieldFCS = value;
			}	
		}
		[ComVisible(false)]                     
		private byte[] fieldFCS;

		/// <summary>
        /// Validate delegate
        /// </summary>
        [DispId(15)]
        public OnValidate Validate
        {
            get
            {
                return validateEvent;
            }
            set
            {
                validateEvent = value;
            }
        }
        [ComVisible(false)]
        private OnValidate validateEvent;

		#endregion MESSAGE FIELDS

		#region OLDER FIELD NAMES
		/// <summary>FT value of a command message (older name)</summary>
		[ComVisible(false)]
		public const byte TYPE_MESSAGE_EXECUTE = EXECUTE;
		/// <summary>FT value of an ask message (older name)</summary>
		[ComVisible(false)]
		public const byte TYPE_MESSAGE_ASK = ASK;
		/// <summary>FT value of a response message (older name)</summary>
		[ComVisible(false)]
		public const byte TYPE_MESSAGE_RESPONSE = RESPONSE;
		/// <summary>FT field (older name)</summary>
		[Browsable(false)]
		public byte FT { get { return FieldFT; } set { FieldFT = value; } }
		/// <summary>FC field (older name)</summary>
		[Browsable(false)]
		public byte[] FC { get { return FieldFC; } set { FieldFC = value; } }
		/// <summary>PD field (older name)</summary>
		[Browsable(false)]
		public byte[] PD { get { return FieldPD; } set { FieldPD = value; } }
		/// <summary>INFO field (older name)</summary>
		[Browsable(false)]
		public byte[] INFO { get { return FieldINFO; } set { FieldINFO = value; } }
		#endregion OLDER FIELD NAMES
		/// <summary>
        /// default constructor
		/// </summary>
		public Message()
		{
		}
		/// <summary>
		/// Abstarct rapresentation of the object 
		/// </summary>
		/// <returns>string</returns>
		[DispId(18)]
		public new virtual string ToString()
		{
			return "Message";
		}
		/// <summary>
		/// Creates a new object that is a copy of the current instance
		/// </summary>
		/// <returns>new IMessage</returns>
		[DispId(19)]
		public virtual IMessage Clone()
		{
			Message result = new Message();
			result.FieldFT = FieldFT;
			if (FieldFC != null)
			{
				byte[] tmpFC = new byte[FieldFC.Length];
				for(int i = 0; i < FieldFC.Length; i++)
				{
					tmpFC[i] = FieldFC[i];
				}
				result.FieldFC = tmpFC;
			}
			byte[] tmpPD = null;
			if (FieldPD != null)
			{
				tmpPD = new byte[FieldPD.Length];
				for(int i = 0; i < FieldPD.Length; i++)
				{
					tmpPD[i] = FieldPD[i];
				}
			}
			result.FieldPD = tmpPD;
			byte[] tmpINFO = null;
			if (FieldINFO != null)
			{
				tmpINFO = new byte[FieldINFO.Length];
				for(int i = 0; i < FieldINFO.Length; i++)
				{
					tmpINFO[i] = FieldINFO[i];
				}
			}
			result.FieldINFO = tmpINFO;
			return result;
		}
		/// <summary>
		/// convert the IMessage instance into a buffer for transmission
		/// </summary>
		/// <returns>byte array</returns>
		[DispId(20)]
		public byte[] ToByteArray()
		{
			int index = 0;
			long bufferLenght= 0;
			// FieldFT
			bufferLenght ++;
			// FieldFC
			if(FieldFC != null) bufferLenght += FieldFC.Length;
			// FieldPD
			if(FieldPD != null) bufferLenght += FieldPD.Length;
			// FIELDINFO
			if(FieldINFO != null) bufferLenght += FieldINFO.Length;
			// FieldFCS
			if(FieldFCS != null) bufferLenght += FieldFCS.Length;

			byte[] buffer = new byte[bufferLenght];
			// FieldFT
			buffer[0] = FieldFT;
			index = 1;
			// FieldFC
			if(FieldFC != null)
			{
				for(int i = 0; i < FieldFC.Length; i++)
				{
					buffer[index + i] = FieldFC[i];
				}
				index += FieldFC.Length;
			}
			// FieldPD
			if(FieldPD != null)
			{
				for(int i = 0; i < FieldPD.Length; i++)
				{
					buffer[index + i] = FieldPD[i];
				}
				index += FieldPD.Length;
			}
			// FieldINFO
			if(FieldINFO != null)
			{
				for(int i = 0; i < FieldINFO.Length; i++)
				{
					buffer[index + i] = FieldINFO[i];
				}
				index += FieldINFO.Length;
			}
			// FieldFCS
			if(FieldFCS != null)
			{
				for(int i = 0; i < FieldFCS.Length; i++)
				{
                    buffer[index + i] = FieldFCS[i];
				}
			}
			return buffer;
		}
		/// <summary>
		/// Validate the FCS field of the message
		/// </summary>
		/// <returns>true: if equal, false: if not equal</returns>
		[DispId(21)]
		public bool ValidateFCS()
		{
			// for calculate FCS concorrectly ,must copy the bytes into a separate buffer and decode __without FCS field __ ! 

			int lenFCSField = 1+FieldFC.Length + FieldPD.Length;
			if (FieldINFO != null)
			{
				lenFCSField = 1 + FieldFC.Length + FieldPD.Length+FieldINFO.Length;
			}

			int i,j;
			int buffIndex =0;
			byte CK_FA = 1;
			byte CK_FB = 0;
			byte[] FCS_FieldBuff = new byte[lenFCSField];

			FCS_FieldBuff[buffIndex++] = FieldFT;
			for (i = 0; i < FieldFC.Length; i++) 
			{
				FCS_FieldBuff[buffIndex++] = FieldFC[i];
			}
			for (i = 0; i < FieldPD.Length; i++) 
			{
				FCS_FieldBuff[buffIndex++] = FieldPD[i];
			}
			if (FieldINFO != null) 
			{
				for (i = 0; i < FieldINFO.Length; i++) 
				{
					FCS_FieldBuff[buffIndex++] = FieldINFO[i];
				}
			}
			for (j = 1; j < lenFCSField; j++) 
			{
				CK_FA = (byte) (CK_FA + FCS_FieldBuff[j]);
				CK_FB = (byte) (CK_FB + CK_FA);          
			}
			if ((this.FieldFCS[0] == CK_FA)	&& (this.FieldFCS[1] == CK_FB)) 
			{
				return true;
			}
			return false;
		}
        /// <summary>
        /// Calculate the FCS field of the message
        /// </summary>
        /// <returns>true: if calculated, false: otherwise</returns>
        [DispId(22)]
        public bool CalculateFCS()
        {
            // for calculate FCS concorrectly ,must copy the bytes into a separate buffer and decode __without FCS field __ ! 

            int lenFCSField = 0;
            int j;
            int buffIndex = 0;
            byte[] FCS_FieldBuff = null;
            byte CK_FA = 0, CK_FB = 0;

            //unite the buffers

            //** bufferlength **
			lenFCSField++;//ft
            if (FieldFC != null)
            {
                lenFCSField += FieldFC.Length;
            }
            if (FieldPD != null)
            {
                lenFCSField += FieldPD.Length;
            }
            if (FieldINFO != null)
            {
                lenFCSField += FieldINFO.Length;
            }

            //** copy **
            FCS_FieldBuff = new byte[lenFCSField];

			FCS_FieldBuff[buffIndex++] = FieldFT;
            if (FieldFC != null)
            {
                for (j = 0; j < FieldFC.Length; j++)
                {
                    FCS_FieldBuff[buffIndex++] = FieldFC[j];
                }
            }

            if (FieldPD != null)
            {
                for (j = 0; j < FieldPD.Length; j++)
                {
                    FCS_FieldBuff[buffIndex++] = FieldPD[j];
                }
            }

            if (FieldINFO != null)
            {
                for (j = 0; j < FieldINFO.Length; j++)
                {
                    FCS_FieldBuff[buffIndex++] = FieldINFO[j];
                }
            }

            //** calc **
            if (buffIndex > 0)
            {
                CK_FA = 1;
                CK_FB = 0;
                for (j = 1; j < lenFCSField; j++)
                {
                    CK_FA = (byte)(CK_FA + FCS_FieldBuff[j]);
                    CK_FB = (byte)(CK_FB + CK_FA);
                }

                FieldFCS = new byte[2];
                FieldFCS[0] = CK_FA;
                FieldFCS[1] = CK_FB;
                return true;
            }
            return false;
        }

        #region ICustomTypeDescriptor Members

        /// <summary>
        /// Returns a collection of custom attributes for this instance of a component.
        /// </summary>
        /// <returns>An AttributeCollection containing the attributes for this object.</returns>
        [DispId(23)]
        public AttributeCollection GetAttributes()
        {
            return TypeDescriptor.GetAttributes(this, true);
        }

        /// <summary>
        /// Returns the class name of this instance of a component.
        /// </summary>
        /// <returns>The class name of the object, or null if the class does not have a name.</returns>
        [DispId(24)]
        public string GetClassName()
        {
            return TypeDescriptor.GetClassName(this, true);
        }

        /// <summary>
        /// Returns the name of this instance of a component.
        /// </summary>
        /// <returns>The name of the object, or null if the object does not have a name.</returns>
        [DispId(25)]
        public string GetComponentName()
        {
            return TypeDescriptor.GetComponentName(this, true);
        }

        /// <summary>
        /// Returns a type converter for this instance of a component.
        /// </summary>
        /// <returns>A TypeConverter that is the converter for this object, or null if there is no TypeConverter for this object.</returns>
        [DispId(26)]
        public TypeConverter GetConverter()
        {
            return TypeDescriptor.GetConverter(this, true);
        }

        /// <summary>
        /// Returns the default event for this instance of a component.
        /// </summary>
        /// <returns>An EventDescriptor that represents the default event for this object, or null if this object does not have events.</returns>
        [DispId(27)]
        public EventDescriptor GetDefaultEvent()
        {
            return TypeDescriptor.GetDefaultEvent(this, true);
        }

        /// <summary>
        /// Returns the default property for this instance of a component.
        /// </summary>
        /// <returns>A PropertyDescriptor that represents the default property for this object, or null if this object does not have properties.</returns>
        [DispId(28)]
        public PropertyDescriptor GetDefaultProperty()
        {
            return TypeDescriptor.GetDefaultProperty(this, true);
        }

        /// <summary>
        /// Returns a collection of custom events for this instance of a component.
        /// </summary>
        /// <param name="attributes">An array of type Attribute that is used as a filter.</param>
        /// <returns>An EventDescriptorCollection containing the events for this object.</returns>
        [DispId(29)]
        public EventDescriptorCollection GetEvents(Attribute[] attributes)
        {
            return TypeDescriptor.GetEvents(this, attributes, true);
        }

        /// <summary>
        /// Returns the events for this instance of a component.
        /// </summary>
        /// <returns>An EventDescriptorCollection containing the events for this object.</returns>
        [DispId(30)]
        public EventDescriptorCollection GetEvents()
        {
            return TypeDescriptor.GetEvents(this, true);
        }

        /// <summary>
        /// Returns a collection of custom properties for this instance of a component.
        /// </summary>
        /// <param name="attributes">An array of type Attribute that is used as a filter.</param>
        /// <returns>A PropertyDescriptorCollection containing the properties for this object.</returns>
        [DispId(31)]
        public PropertyDescriptorCollection GetProperties(Attribute[] attributes)
        {
            if (pds == null)
            {
                PropertyDescriptorCollection all = TypeDescriptor.GetProperties(this, attributes, true);
                pds = new PropertyDescriptorCollection(null);
                foreach (PropertyDescriptor pd in all)
                {
                    pds.Add(pd);
                }
            }

            #region reorder properties

            PropertyDescriptor pdTmp = null;
            pdTmp = pds.Find("FieldFT", true);
            if (pds.IndexOf(pdTmp) != 0)
            {
                pds.Remove(pdTmp);
                pds.Insert(0, pdTmp);
            }
            pdTmp = pds.Find("FieldFC", true);
            if (pds.IndexOf(pdTmp) != 1)
            {
                pds.Remove(pdTmp);
                pds.Insert(1, pdTmp);
            }
            pdTmp = pds.Find("FieldPD", true);
            if (pds.IndexOf(pdTmp) != 2)
            {
                pds.Remove(pdTmp);
                pds.Insert(2, pdTmp);
            }
            pdTmp = pds.Find("FieldINFO", true);
            if (pds.IndexOf(pdTmp) != 3)
            {
                pds.Remove(pdTmp);
                pds.Insert(3, pdTmp);
            }
            pdTmp = pds.Find("FieldFCS", true);
            if (pds.IndexOf(pdTmp) != 4)
            {
                pds.Remove(pdTmp);
                pds.Insert(4, pdTmp);
            }

            #endregion

            return pds;
        }

        /// <summary>
        /// Returns the properties for this instance of a component.
        /// </summary>
        /// <returns>A PropertyDescriptorCollection containing the properties for this object.</returns>
        [DispId(32)]
        public PropertyDescriptorCollection GetProperties()
        {
            if (pds == null)
            {
                PropertyDescriptorCollection all = TypeDescriptor.GetProperties(this, true);
                pds = new PropertyDescriptorCollection(null);
                foreach (PropertyDescriptor pd in all)
                {
                    pds.Add(pd);
                }
            }

            #region reorder properties

            PropertyDescriptor pdTmp = null;
            pdTmp = pds.Find("FieldFT", true);
            if (pds.IndexOf(pdTmp) != 0)
            {
                pds.Remove(pdTmp);
                pds.Insert(0, pdTmp);
            }
            pdTmp = pds.Find("FieldFC", true);
            if (pds.IndexOf(pdTmp) != 1)
            {
                pds.Remove(pdTmp);
                pds.Insert(1, pdTmp);
            }
            pdTmp = pds.Find("FieldPD", true);
            if (pds.IndexOf(pdTmp) != 2)
            {
                pds.Remove(pdTmp);
                pds.Insert(2, pdTmp);
            }
            pdTmp = pds.Find("FieldINFO", true);
            if (pds.IndexOf(pdTmp) != 3)
            {
                pds.Remove(pdTmp);
                pds.Insert(3, pdTmp);
            }
            pdTmp = pds.Find("FieldFCS", true);
            if (pds.IndexOf(pdTmp) != 4)
            {
                pds.Remove(pdTmp);
                pds.Insert(4, pdTmp);
            }

            #endregion

            return pds;
        }

        /// <summary>
        /// Returns an object that contains the property described by the specified property descriptor.
        /// </summary>
        /// <param name="pd">A PropertyDescriptor that represents the property whose owner is to be found.</param>
        /// <returns>An Object that represents the owner of the specified property.</returns>
        [DispId(33)]
        public object GetPropertyOwner(PropertyDescriptor pd)
        {
            return this;
        }

        /// <summary>
        /// Returns an editor of the specified type for this instance of a component.
        /// </summary>
        /// <param name="editorBaseType">A Type that represents the editor for this object.</param>
        /// <returns>An Object of the specified type that is the editor for this object, or null if the editor cannot be found.</returns>
        [DispId(34)]
        public object GetEditor(System.Type editorBaseType)
        {
            return TypeDescriptor.GetEditor(this, typeof(ByteArrayEditor.ByteArrayEditor), true);
        }

        #endregion
    }
}
