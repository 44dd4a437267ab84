/*
 * Builds the execute form of the available-fonts message (command code 120), whose INFO is a list
 * of font heights, one byte each. The constructor that takes an array routes through Init. Init
 * sets FT and FC, then either copies the heights into INFO with their count in PD or clears INFO.
 * Clone copies PD and INFO into a new instance.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Nit.Pelsario.Comm.Command
{
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("4B4C339F-6966-4ed4-A843-4C11D1DF391C")]
    public class ExecuteAvailableFonts : AvailableFonts, IMessage, IParse
    { 
        /// <summary>
        /// Only FT and FC are set here; PD and INFO keep whatever the AvailableFonts constructor
        /// leaves.
        /// </summary>
        public ExecuteAvailableFonts() 
            :base()
        {
            FT = Message.TYPE_MESSAGE_EXECUTE;
            FC = new byte[] { 120 }; //COMMAND_AVIALABLE_FONTS = 120
        }
        public ExecuteAvailableFonts(byte[] availableFontsHeight)
            :base()
        {
            this.Init(ref availableFontsHeight);
        }

        #region ICommBytesInit members
        //buildup Message
        [DispId(45)]
        public void Init(
            ref byte[] availableFontsHeight
            )
        {
            FT = Message.TYPE_MESSAGE_EXECUTE;
            FC = new byte[] { 120 }; //COMMAND_AVIALABLE_FONTS = 120
            if(availableFontsHeight != null)
            {
                // PD holds the count as the four bytes BitConverter produces for an int in the
                // machine's byte order, so 5 heights give {5, 0, 0, 0} on a little-endian host.
                PD = BitConverter.GetBytes(availableFontsHeight.Length);
                // The heights are copied, so later changes to the caller's array do not reach
                // INFO. The ref parameter is never reassigned.
                byte[] info = new byte[availableFontsHeight.Length];
                for(int i=0; i<availableFontsHeight.Length; ++i)
                {
                    info[i] = availableFontsHeight[i];
                }
                INFO = info;
            }
            else
            {
                // A null array clears INFO and AvailableFontsHeight but leaves PD as it was.
                AvailableFontsHeight = null;
                INFO = null;
            }
        }
        #endregion

        #region for debud, print current class member    
        [DispId(46)]
        public new string ToString()
        {
            return "ExecuteAvailableFonts";
        }
        #endregion

        #region IMessage members
        [DispId(47)]
        public new IMessage Clone()
        {
            ExecuteAvailableFonts cma = new ExecuteAvailableFonts();
            byte[] pd = null;
            if (this.PD != null)
            {
                pd = new byte[this.PD.Length];
                for (int i = 0; i < PD.Length; i++)
                    pd[i] = this.PD[i];
            }
            cma.PD = pd;
            
            byte[] info = null;
            if (this.INFO != null)
            {
                info = new byte[this.INFO.Length];
                for (int i = 0; i < info.Length; i++)
                    info[i] = this.INFO[i];
            }
            cma.INFO = info;            
            return cma;
        }
        #endregion
    }
}
