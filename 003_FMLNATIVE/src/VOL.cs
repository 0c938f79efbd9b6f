/*
 * Returns the volume series with the VOLSTICK attribute as the single output of a volume view.
 */
using ValraNor.Finance;



namespace FML.NATIVE

{
    public class VOL : FormulaBase

    {

        public VOL()

            : base()

        {

        }



        public override FormulaPackage Run(ValraNor.Finance.DataProvider.IDataProvider DP)

        {

            // The provider is assigned before VOL is read, because VOL takes its data from it.
            DataProvider = DP;

            FormulaData V = VOL;

            V.SetAttrs("VOLSTICK");


            return new FormulaPackage(new FormulaData[] { V }, "");

        }



        public override string LongName { get { return "Volume View"; } }



        public override string Description { get { return ""; } }



    }

}
