/*
 * Computes a simple moving average of the input series C over N bars and returns it as one line,
 * using MA where EMA.cs uses EMA.
 */
using ValraNor.Finance;



namespace FML.NATIVE

{
    public partial class MA : FormulaBase

    {

        public MA()

            : base()

        {

            // N defaults to 12 and is bounded by 1 and 1000.
            AddParam("N", 12, 1, 1000);

        }



        public override FormulaPackage Run(ValraNor.Finance.DataProvider.IDataProvider DP)

        {

            DataProvider = DP;

            // The local is named ema but holds the result of MA(C, N).
            FormulaData ema = MA(C, N);


            return new FormulaPackage(new FormulaData[] { ema }, "");

        }



        public override string LongName { get { return "Moving Average"; } }



        public override string Description { get { return ""; } }



    }

}
