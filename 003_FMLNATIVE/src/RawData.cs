/*
 * Fetches a raw series from the data provider by the DataName parameter, names it "O" and labels
 * it with that name. The provider is assigned first because ORGDATA reads from it.
 */
using System.Linq;




using ValraNor.Finance;



namespace FML.NATIVE

{
    public partial class RawData : FormulaBase

    {

        public RawData()

            : base()

        {

            DATANAME = "";

            // DATANAME starts empty and is expected to be supplied through this parameter.
            AddParam("DataName", "0", "0", "0");

        }



        public override FormulaPackage Run(ValraNor.Finance.DataProvider.IDataProvider DP)

        {

            DataProvider = DP;

            FormulaData O = ORGDATA(DATANAME);

            O.Name = "O";

            // This overload receives O, so the label is attached to that series.
            SETNAME(O, DATANAME);


            return new FormulaPackage(new FormulaData[] { O }, "");

        }



        public override string LongName { get { return "Provide raw data from data provider"; } }



        public override string Description { get { return ""; } }



    }

}
