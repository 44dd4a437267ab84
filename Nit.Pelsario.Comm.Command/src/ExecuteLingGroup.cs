/*
 * Builds and parses the execute form of a linguistic-group message whose INFO is five single
 * bytes: group code, version, release, build and total language count. The constructor and Init
 * both fix FT, FC and PD. Init writes INFO and the properties together, while the FieldINFO setter
 * decodes incoming INFO into those properties.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
	/// <summary>
	/// Summary description for ExecuteLingGroup.
	/// </summary>
	[GuidAttribute("F7EFB26D-D872-4fd0-97CF-BBC87FDC4697")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
	public class ExecuteLingGroup : LingGroup, IMessage, IParse
	{
		#region attributes

		/// <summary>
		/// Needs at least five bytes. Extra bytes stay in INFO but are ignored, and shorter or null
		/// input changes no property.
		/// </summary>
		[DispId(50)]
        public new byte[] FieldINFO
        {
            [DispId(0)]
            get
            {
                return base.FieldINFO;
            }
            [DispId(0)]
            set
            {
                base.FieldINFO = value;
                if (value != null && 
				    value.Length >= 5)
                {
                    BtLinguisticGroupCode = this.FieldINFO[0];
                    Version = this.FieldINFO[1];
                    Release = this.FieldINFO[2];
                    Build = this.FieldINFO[3];
					TotLangNum = this.FieldINFO[4];
                }
            }
        }
		#endregion
		#region operations
		/// <summary>
		/// Starts with a zero-filled five-byte INFO. It is assigned through base.FieldINFO, so the
		/// decode in this class does not run.
		/// </summary>
		public ExecuteLingGroup()
		{
			FieldFT = (byte)CommandType.Execute;
			FieldFC = new byte[]{98};
			FieldPD = new byte[]{5, 0, 5};
            base.FieldINFO = new byte[5];
		}

        public ExecuteLingGroup(byte btLinguisticGroupCode, byte version,
            byte release, byte build, byte totLangNum)
            : this()
        {
            Init(btLinguisticGroupCode, version, release, build, totLangNum);
        }

		/// <summary>
		/// Init re-sets FT, FC and PD too, so calling it restores the execute header even on an
		/// instance whose header was changed.
		/// </summary>
		[DispId(51)]
		public void Init(byte btLinguisticGroupCode, byte version,
            byte release, byte build, byte totLangNum)
		{
			FieldFT = (byte)CommandType.Execute;
			FieldFC = new byte[]{98};
			FieldPD = new byte[]{5, 0, 5};
            byte[] byInfo = new byte[5];
			byInfo[0] = btLinguisticGroupCode;
			byInfo[1] = version;
			byInfo[2] = release;
            byInfo[3] = build;
			byInfo[4] = totLangNum;
            base.FieldINFO = byInfo;
			BtLinguisticGroupCode = btLinguisticGroupCode;
			Version = version;
			Release = release;
			Build = build;
			TotLangNum = totLangNum;
		}

		[DispId(52)]
		public new String ToString()
		{
			return "ExecuteLingGroup";
		}
        /// <summary>
        /// The copied INFO goes through this class's setter, which decodes the five bytes onto the
        /// clone; a null INFO leaves the clone's properties untouched.
        /// </summary>
        [DispId(53)]
        public new IMessage Clone()
        {
            ExecuteLingGroup obj = new ExecuteLingGroup();
            byte[] byPD = null;
            if (FieldPD != null)
            {
                byPD = new byte[FieldPD.Length];
                for (int i = 0; i < FieldPD.Length; ++i)
                {
                    byPD[i] = FieldPD[i];
                }
            }
            obj.FieldPD = byPD;
            byte[] byInfo = null;
            if (FieldINFO != null)
            {
                byInfo = new byte[FieldINFO.Length];
                for (int i = 0; i < FieldINFO.Length; ++i)
                {
                    byInfo[i] = FieldINFO[i];
                }
            }
            obj.FieldINFO = byInfo;
            return (IMessage)obj;
        }
		#endregion
	}
}
