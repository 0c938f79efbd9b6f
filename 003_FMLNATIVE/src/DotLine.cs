/*
 * Draws a constant line at level N with dashed red styling. This dashed version adds styling
 * attributes to the plain constant line that HL returns.
 */
using ValraNor.Finance;



namespace FML.NATIVE

{
    public partial class DotLine : FormulaBase

    {

        public DotLine()

            : base()

        {

            // N defaults to 0 and is bounded by 0 and 20000.
            AddParam("N", 0, 0, 20000);

        }



        public override FormulaPackage Run(ValraNor.Finance.DataProvider.IDataProvider DP)

        {

            DataProvider = DP;

            // N is turned into a FormulaData line so it can carry style attributes and be
            // packaged.
            FormulaData HL = N;

            HL.SetAttrs("StyleDash,ColorRed");


            return new FormulaPackage(new FormulaData[] { HL }, "");

        }



        public override string LongName { get { return "Dot Horizon Line"; } }



        public override string Description { get { return ""; } }



    }

}
