namespace PluralEyesPremiere
{
    /// <summary>
    /// The status word of the object model's progress callback: the phase in the bits that
    /// 0x0fff0000 selects, the stage or error code in those of 0x000fffff.
    /// </summary>
    public class Constant
    {
        public enum PPMSG_PHASE
        {
            PPMSG_PHASE_PROGRESS = 0x00100000,
            PPMSG_PHASE_AUDIO = 0x00200000,
            PPMSG_PHASE_FINISHED = 0x00300000,
            PPMSG_PHASE_ERROR = 0x00400000,
            PPMSG_PHASE_ERROR2 = 0x00500000
        }

        public enum PPMSG_ERROR
        {
            PPMSG_ERROR_CANCELED = 3
        }
    }
}
