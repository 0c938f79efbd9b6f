/*
 * Returns the parameter N as a constant line with no styling attributes.
 */
using ValraNor.Finance;



namespace FML.NATIVE

{
    public partial class HL : FormulaBase

    {

        public HL()

            : base()

        {

            AddParam("N", 0, 1, 20000);

        }



        public override FormulaPackage Run(ValraNor.Finance.DataProvider.IDataProvider DP)

        {

            DataProvider = DP;

            // N becomes the only output with no attributes set, so the default line style applies.
            FormulaData HL = N;


            return new FormulaPackage(new FormulaData[] { HL }, "");

        }



        public override string LongName { get { return "Horizon Line"; } }



        public override string Description { get { return ""; } }



    }

}
