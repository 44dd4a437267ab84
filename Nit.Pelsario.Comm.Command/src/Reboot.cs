/*
 * Defines the reboot command as a Reboot base with one concrete form, ExecuteReboot, which sends
 * command code 11 with an empty payload. Clone on either class creates a fresh instance of that
 * class and copies PD and INFO into it. FT and FC on the copy therefore come from its own
 * constructor, not from the source object.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Reboot declares no constructor, so a bare Reboot has no FT, FC or PD beyond what Message
    /// gives.
    /// </summary>
    [Guid("224989B5-1B92-4a7a-9523-FF445FAB1BEB")]
    public class Reboot : Message, IMessage, IParse 
    {
        #region for debud, print current class member
        [DispId(40)]
        public new string ToString()
        {
            return "Reboot";
        }
        #endregion

        #region IMessage members
        [DispId(41)]
        public new IMessage Clone()
        {
            Reboot cma = new Reboot();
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

    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("664ACE77-351F-4908-ADDF-5050A0EC7D3D")]
    public class ExecuteReboot : Reboot, IMessage, IParse
    {
        public ExecuteReboot()
            : base()
        {
            FT = Message.TYPE_MESSAGE_EXECUTE;
            FC = new byte[] { 11 }; //COMMAND_OPERATE = 11
            // PD {0} marks an empty payload; INFO is not assigned here.
            PD = new byte[] {0};
        }

        #region for debud, print current class member    
        /// <summary>
        /// Declared with new, so only a call through an ExecuteReboot reference returns this name;
        /// through Reboot it returns "Reboot".
        /// </summary>
        [DispId(50)]
        public new string ToString()
        {
            return "ExecuteReboot";
        }
        #endregion

        #region IMessage members
        [DispId(51)]
        public new IMessage Clone()
        {
            ExecuteReboot cma = new ExecuteReboot();

            // A null PD or INFO stays null on the copy rather than becoming an empty array.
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
