/*
 * Checks the built-in formulas against a four-bar data set whose expected values are worked out by
 * hand. Provider builds symbol AAA and registers BBB under it. Run looks a formula up by name,
 * runs it on a fresh provider and takes its first output series, and Values reduces that series to
 * its in-view numbers. Test parallelisation is turned off for the whole assembly, so these tests
 * and the dialog tests run one at a time.
 */
using System;
using System.Collections.Generic;
using ValraNor.Finance;
using ValraNor.Finance.DataProvider;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class FormulaTests
{
    // Bars of AAA on dates 1..4; BBB has no bar on date 3.
    internal static StockDataProvider Provider()
    {
        // Columns are keyed by upper-case names; every column has one value per DATE entry.
        StockDataProvider aaa = new StockDataProvider("AAA", new Dictionary<string, double[]>
        {
            { "DATE", new double[] { 1, 2, 3, 4 } }, { "OPEN", new double[] { 9, 10, 11, 12 } },
            { "HIGH", new double[] { 11, 12, 13, 14 } }, { "LOW", new double[] { 8, 9, 10, 11 } },
            { "CLOSE", new double[] { 10, 12, 14, 16 } }, { "VOLUME", new double[] { 100, 200, 300, 400 } },
        });
        // BBB lacks date 3, so date alignment can be checked against AAA's four bars.
        aaa.Stocks["BBB"] = new StockDataProvider("BBB", new Dictionary<string, double[]>
        {
            { "DATE", new double[] { 1, 2, 4 } }, { "CLOSE", new double[] { 5, 6, 7 } },
        });
        return aaa;
    }

    private static FormulaData Run(string name, out FormulaBase formula)
    {
        formula = FormulaBase.GetFormulaByName(name);
        // A new provider on each call keeps tests from sharing state through it.
        return formula.Run(Provider()).Data[0];
    }

    private static double[] Values(string name)
    {
        FormulaBase formula;
        return Run(name, out formula).GetInViewData();
    }

    [Fact]
    public void MA_AveragesTheLastNClosesAfterNBars()
    {
        // MA(3) needs three closes: bar 3 is (10+12+14)/3 = 12 and bar 4 is (12+14+16)/3 = 14.
        Assert.Equal(new[] { double.NaN, double.NaN, 12, 14 }, Values("MA(3)"));
    }

    [Fact]
    public void EMA_WeighsEachCloseByTwoOverNPlusOne()
    {
        // With N=3 the weight is 2/4 = 0.5, starting from the first close 10: 0.5·12+0.5·10 = 11,
        // then 12.5, then 14.25.
        Assert.Equal(new[] { 10, 11, 12.5, 14.25 }, Values("Native.EMA(3)"));
    }

    [Fact]
    public void EMA_StartsAgainAfterNaN()
    {
        StockDataProvider gap = new StockDataProvider("X", new Dictionary<string, double[]>
        {
            { "DATE", new double[] { 1, 2, 3 } }, { "CLOSE", new[] { double.NaN, 2, 4 } },
        });
        // The leading NaN is carried, the average restarts at 2, then 0.5·4+0.5·2 = 3.
        Assert.Equal(new[] { double.NaN, 2, 3 }, FormulaBase.GetFormulaByName("Native.EMA(3)").Run(gap).Data[0].GetInViewData());
    }

    [Fact]
    public void HL_And_DotLine_DrawConstantLines()
    {
        FormulaBase formula;
        Assert.Equal(new double[] { 5, 5, 5, 5 }, Values("HL(5)"));
        Assert.Equal(new[] { "StyleDash", "ColorRed" }, Run("DotLine", out formula).Attrs);
        Assert.Equal(new double[] { 0, 0, 0, 0 }, Values("DotLine"));
    }

    [Fact]
    public void VOL_DrawsVolumeSticks()
    {
        FormulaBase formula;
        FormulaData vol = Run("VOL", out formula);
        Assert.Equal(new double[] { 100, 200, 300, 400 }, vol.GetInViewData());
        Assert.Equal(new[] { "VOLSTICK" }, vol.Attrs);
    }

    [Fact]
    public void MAIN_DrawsCandlesTitledWithTheSymbol()
    {
        FormulaBase formula;
        FormulaData main = Run("MAIN", out formula);
        Assert.Equal(FormulaRenderType.Candlestick, main.RenderType);
        // "O" and "L" name the open and low sub-series; the unnamed series is the close.
        Assert.Equal(new double[] { 9, 10, 11, 12 }, main.GetInViewData("O"));
        Assert.Equal(new double[] { 8, 9, 10, 11 }, main.GetInViewData("L"));
        Assert.Equal(new double[] { 10, 12, 14, 16 }, main.GetInViewData());
        Assert.Equal("AAA", formula.Title);
        Assert.False(formula.TextVisible || main.TextVisible);
    }

    [Fact]
    public void RawData_GivesTheNamedColumnLabelledWithIt()
    {
        FormulaBase formula;
        FormulaData high = Run("RawData(high)", out formula);
        Assert.Equal(new double[] { 11, 12, 13, 14 }, high.GetInViewData());
        Assert.Equal("high", high.Name);
    }

    [Fact]
    public void COMPARESTOCK_SetsTheOtherSymbolAgainstTheseBarsByDate()
    {
        FormulaBase formula;
        FormulaData other = Run("COMPARESTOCK(BBB)", out formula);
        // BBB's closes are placed on AAA's dates; date 3 has no BBB bar and gives NaN.
        Assert.Equal(new[] { 5, 6, double.NaN, 7 }, other.GetInViewData());
        Assert.Equal(new[] { "FirstDataOfView" }, other.Attrs);
        Assert.Equal("BBB", formula.Title);
    }

    [Fact]
    public void MissingColumnOrSymbol_GivesNaN()
    {
        double[] none = { double.NaN, double.NaN, double.NaN, double.NaN };
        // RawData with no column name and COMPARESTOCK of an unregistered symbol both give all
        // NaN.
        Assert.Equal(none, Values("RawData"));
        Assert.Equal(none, Values("COMPARESTOCK(CCC)"));
    }

    [Fact]
    public void ERROR_IsTitledWithItsMessage_AndStandsInForUnknownNames()
    {
        FormulaBase formula;
        Run("ERROR", out formula);
        Assert.Equal("Errors", formula.Title);
        // MACD is not a built-in, so an ERROR formula is returned, its one series "A" hidden and
        // all NaN.
        FormulaData a = Run("MACD(12,26)", out formula);
        Assert.IsType<FML.NATIVE.ERROR>(formula);
        Assert.Equal("MACD not found", formula.Title);
        Assert.Equal("A", a.Name);
        Assert.False(a.TextVisible);
        Assert.Equal(new[] { double.NaN, double.NaN, double.NaN, double.NaN }, a.GetInViewData());
    }

    [Fact]
    public void Parameters_KeepTheirDefaultOnBadText_AndAreClampedIntoRange()
    {
        // "abc" does not parse, so MA keeps its default 12; HL with no text keeps 0, while HL(0)
        // is raised to 1.
        Assert.Equal(12, ((FML.NATIVE.MA) FormulaBase.GetFormulaByName("MA(abc)")).N);
        Assert.Equal(0, ((FML.NATIVE.HL) FormulaBase.GetFormulaByName("HL")).N);
        Assert.Equal(1, ((FML.NATIVE.HL) FormulaBase.GetFormulaByName("HL(0)")).N);
    }

    [Fact]
    public void RawData_WithAnEmptyName_GivesNaN()
    {
        Assert.Equal(new[] { double.NaN, double.NaN, double.NaN, double.NaN }, Values("RawData()"));
    }

    // In a new domain no formula is loaded until the engine loads it.
    [Fact]
    public void Formulas_AreFoundWithoutTheHostLoadingThem()
    {
        // The new domain shares this one's setup; the lookup runs inside it, and only the type's
        // name, a string, is passed back.
        AppDomain domain = AppDomain.CreateDomain("formulas", null, AppDomain.CurrentDomain.SetupInformation);
        domain.DoCallBack(() => AppDomain.CurrentDomain.SetData("MA", FormulaBase.GetFormulaByName("MA").FullName));
        Assert.Equal("FML.NATIVE.MA", domain.GetData("MA"));
        AppDomain.Unload(domain);
    }
}
