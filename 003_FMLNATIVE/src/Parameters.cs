namespace FML.NATIVE
{
    // The parameter fields: AddParam binds each parameter to the public field of its name.

    public partial class EMA
    {
        public double N;
    }

    public partial class MA
    {
        public double N;
    }

    public partial class HL
    {
        public double N;
    }

    public partial class DotLine
    {
        public double N;
    }

    public partial class COMPARESTOCK
    {
        public string STOCKNAME;
    }

    public partial class ERROR
    {
        public string MSG;
    }

    public partial class RawData
    {
        public string DATANAME;
    }
}
