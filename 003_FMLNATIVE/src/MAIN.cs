/*
 * Returns the main price series STOCK as one output named "M" and labels the formula with
 * STKLABEL. It hides both the formula's text and the series' value text.
 */
using ValraNor.Finance;



namespace FML.NATIVE

{
    public class MAIN : FormulaBase

    {

        public MAIN()

            : base()

        {

        }



        public override FormulaPackage Run(ValraNor.Finance.DataProvider.IDataProvider DP)

        {

            DataProvider = DP;

            FormulaData M = STOCK;

            M.Name = "M";

            SETNAME(STKLABEL);

            // The call without a series hides the formula-level text, and the next call hides the
            // text of M itself.
            SETTEXTVISIBLE(false);

            SETTEXTVISIBLE(M, false);


            return new FormulaPackage(new FormulaData[] { M }, "");

        }



        public override string LongName { get { return "Main View"; } }



        public override string Description { get { return ""; } }



    }

}
