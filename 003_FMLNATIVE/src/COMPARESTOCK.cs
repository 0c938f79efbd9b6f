/*
 * Plots the close series of a second stock, chosen by the StockName parameter, as one output and
 * names the formula after that stock. The data provider is assigned first because FML reads the
 * series through it.
 */
using ValraNor.Finance;



namespace FML.NATIVE

{
    public partial class COMPARESTOCK : FormulaBase

    {

        public COMPARESTOCK()

            : base()

        {

            STOCKNAME = "";

            AddParam("StockName", "0", "0", "0");

        }



        public override FormulaPackage Run(ValraNor.Finance.DataProvider.IDataProvider DP)

        {

            DataProvider = DP;

            FormulaData cmpStock = FML(STOCKNAME, "C");

            cmpStock.SetAttrs(" FirstDataOfView");

            // The formula's label follows the StockName value, so the display name changes with
            // the chosen stock.
            SETNAME(STOCKNAME);


            return new FormulaPackage(new FormulaData[] { cmpStock }, "");

        }



        public override string LongName { get { return "Compare Stock"; } }



        public override string Description { get { return ""; } }



    }

}
