/*
 * Returns a placeholder instead of data: a single NaN series named "A" whose value text is hidden.
 * The formula's name is set to the MSG parameter, so the message appears as the label.
 */
using System;






using ValraNor.Finance;



namespace FML.NATIVE

{
    public partial class ERROR : FormulaBase

    {

        public ERROR()

            : base()

        {

            MSG = "";

            // MSG defaults to the text "Errors".
            AddParam("MSG", "Errors", "0", "0");

        }



        public override FormulaPackage Run(ValraNor.Finance.DataProvider.IDataProvider DP)

        {

            DataProvider = DP;

            // NaN gives a line with no plottable value, so only the label carries meaning.
            FormulaData M = Double.NaN;

            M.Name = "A";

            SETNAME(MSG);

            SETTEXTVISIBLE(M, false);


            return new FormulaPackage(new FormulaData[] { M }, "");

        }



        public override string LongName { get { return "ERROR"; } }



        public override string Description { get { return ""; } }



    }

}
