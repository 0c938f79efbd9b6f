/*
 * Computes an exponential moving average of the input series C over N bars and returns it as the
 * only line.
 */
using ValraNor.Finance;



namespace FML.NATIVE

{
    public partial class EMA : FormulaBase

    {

        public EMA()

            : base()

        {

            // N defaults to 12 and is bounded by 1 and 1000, so a zero period cannot be chosen.
            AddParam("N", 12, 1, 1000);

        }



        public override FormulaPackage Run(ValraNor.Finance.DataProvider.IDataProvider DP)

        {

            DataProvider = DP;

            // The provider assignment above must come first so that C reads the current data.
            FormulaData ema = EMA(C, N);


            return new FormulaPackage(new FormulaData[] { ema }, "");

        }



        public override string LongName { get { return "Exponential Moving Averages"; } }



        public override string Description { get { return ""; } }



    }

}
