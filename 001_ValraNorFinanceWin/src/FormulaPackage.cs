namespace ValraNor.Finance
{
    /// <summary>
    /// What a formula's Run returns: its series, in drawing order.
    /// </summary>
    public class FormulaPackage
    {
        public readonly FormulaData[] Data;
        public readonly string Label;

        public FormulaPackage(FormulaData[] Data, string Label)
        {
            this.Data = Data;
            this.Label = Label;
        }
    }
}
