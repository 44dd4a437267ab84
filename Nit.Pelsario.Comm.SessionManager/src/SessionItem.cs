using Nit.Pelsario.Comm.Command;

namespace Nit.Pelsario.Comm.SessionManager
{
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.InteropServices.GuidAttribute("74A061DE-07EB-4ff2-AA98-AAA19757FA31")]
    public class SessionItem
    {
        public SessionItem(IMessage message, DirectionType direction)
        {
            this.Init(message, direction);
        }

        public SessionItem(IMessage message, DirectionType direction, bool stopSession)
        {
            this.Init(message, direction, stopSession);
        }

        public SessionItem()
        {
        }

        [System.Runtime.InteropServices.DispId(1)]
        public IMessage Message { get; set; }
        [System.Runtime.InteropServices.DispId(3)]
        public DirectionType Direction { get; set; }
        [System.Runtime.InteropServices.DispId(2)]
        public OnValidate Validate { get; set; }
        [System.Runtime.InteropServices.DispId(5)]
        public bool stopSession { get; set; }

        /// <summary>
        /// Tipi di Comando da Inviare/Ricevere
        /// </summary>
        [System.Runtime.InteropServices.GuidAttribute("D567EA6B-F066-486d-A5CB-3168B8EE4A0E")]
        public enum DirectionType
        {
            Output = 0x00,  //Comando da Inviare
            Input = 0x01,   //Comando da Ricevere
            // names the callers use for the same two directions
            TX = Output, RX = Input,
            outbound = Output, inbound = Input,
            Execute = Output, Receive = Input,
            IN = Output, OUT = Input    // as seen from the device: into it, out of it
        };

        /// <summary>
        /// Metodo per validare il comando in ingresso
        /// </summary>
        /// <returns></returns>
        [System.Runtime.InteropServices.GuidAttribute("6811E00A-3C1D-4dcb-9E4B-F89D0C644F0B")]
        public delegate bool OnValidate(Session session);

        /// <summary>
        /// Inizializza il comando
        /// </summary>
        /// <param name="message">Comando da eseguire</param>
        /// <param name="direction">Direzione del comando</param>
        /// <returns></returns>
        [System.Runtime.InteropServices.DispId(4)]
        public void Init(IMessage message, DirectionType direction)
        {
            this.Message = message;
            this.Direction = direction;
            this.stopSession = true;
        }

        /// <summary>
        /// Inizializza il comando
        /// </summary>
        /// <param name="message"></param>
        /// <param name="direction"></param>
        /// <param name="stopSession"></param>
        /// <returns></returns>
        [System.Runtime.InteropServices.DispId(6)]
        public void Init(IMessage message, DirectionType direction, bool stopSession)
        {
            this.Message = message;
            this.Direction = direction;
            this.stopSession = stopSession;
        }
    }
}
