using obmevel.psm_knl.psm_Kernel;

namespace psm_cfunc
{
    /// <summary>
    /// Pipe connected to a well and its level at the well; pipe is null for a level read from the
    /// drawing only.
    /// </summary>
    public class ConnectInfo
    {
        public Communic pipe;
        public descrH otmetka;
        public ConnectInfo(Communic _pipe, descrH _otmetka)
        {
            pipe = _pipe;
            otmetka = _otmetka;
        }
    }
}
