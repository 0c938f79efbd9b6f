/*
 * Drives a FormulaManager dialog through its own controls while it is on screen, then reads back
 * what it kept. Show hooks the dialog's Shown event to run each test's action and then click OK,
 * so the blocking ShowForm call returns. Controls are found by name, and Leave raises the
 * protected OnLeave that commits a box's edit. After the dialog closes, the assertions read
 * CurrentFormulas, the formulas joined by '#', and the boxes, which still hold their last values.
 */
using System;
using System.Linq;
using System.Runtime.ExceptionServices;
using System.Windows.Forms;
using ValraNor.Finance;
using ValraNor.Finance.Win;
using Xunit;

// FormulaManager driven through its own controls while its dialog is up (needs a display: xvfb-run).
public class FormulaManagerTests
{
    private readonly FormulaManager manager = new FormulaManager();

    private T Get<T>(string name) where T : Control
    {
        // Find searches child controls too (true); indexing [0] throws if no control has that
        // name.
        return (T) this.manager.Controls.Find(name, true)[0];
    }

    private ListBox List
    {
        get { return this.Get<ListBox>("lbFormulaList"); }
    }

    // Shows the dialog, runs Act in it, then presses OK.
    private DialogResult Show(string[] formulas, Action act)
    {
        ExceptionDispatchInfo error = null;
        this.manager.Shown += (s, e) =>
        {
            // The failure is caught so OK is still clicked; otherwise the dialog would stay up and
            // the test would hang.
            try { act(); } catch (Exception x) { error = ExceptionDispatchInfo.Capture(x); }
            this.Get<Button>("btnOK").PerformClick();
        };
        // A null list calls the parameterless ShowForm, which starts from whatever CurrentFormulas
        // already holds, as ChoosingAFavourite sets it.
        DialogResult result = formulas == null ? this.manager.ShowForm() : this.manager.ShowForm(formulas);
        // Rethrows the captured failure on the test thread with its original stack trace.
        error?.Throw();
        return result;
    }

    private void Leave(string box)
    {
        // OnLeave is protected, so it is invoked by reflection; changing Text alone does not
        // rewrite the selected formula.
        typeof(Control).GetMethod("OnLeave", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(this.Get<TextBox>(box), new object[] { EventArgs.Empty });
    }

    [Fact]
    public void ShowForm_ListsTheFormulasAndOffersEachClassOnce()
    {
        ComboBox favourites = this.Get<ComboBox>("ddlFavoriteFormula");
        Assert.Equal(DialogResult.OK, this.Show(new[] { "MA(12)", "Native.EMA(26)", "NATIVE.EMA", "MACD" }, () =>
        {
            Assert.Equal("12", this.Get<TextBox>("tbP1").Text);
            // Skip(1) drops the first entry; "Native.EMA(26)" and "NATIVE.EMA" yield one EMA
            // entry, and the unknown "MACD" shows up as ERROR.
            Assert.Equal(new[] { "MA (Moving Average)", "EMA (Exponential Moving Averages)", "ERROR (ERROR)" }, favourites.Items.Cast<object>().Skip(1).Select(f => favourites.GetItemText(f)));
        }));
        Assert.Equal("MA(12)#Native.EMA(26)#NATIVE.EMA#MACD", this.manager.CurrentFormulas);
    }

    [Fact]
    public void EditingABox_RewritesTheSelectedFormula()
    {
        this.Show(new[] { "MA(12)", "Native.EMA(26)" }, () =>
        {
            // Selecting the second formula makes tbP1 edit its parameter, so 26 becomes 30 while
            // MA(12) is untouched.
            this.List.SelectedIndex = 1;
            this.Get<TextBox>("tbP1").Text = "30";
            this.Leave("tbP1");
        });
        Assert.Equal("MA(12)#Native.EMA(30)", this.manager.CurrentFormulas);
    }

    [Fact]
    public void LeavingABoxAfterTheLastFormulaIsDeleted_ChangesNothing()
    {
        this.Show(new[] { "MA(12)" }, () =>
        {
            this.Get<Button>("btnDelete").PerformClick();
            this.Get<TextBox>("tbP1").Text = "30";
            this.Leave("tbP1");
        });
        Assert.Equal("", this.manager.CurrentFormulas);
    }

    [Fact]
    public void Delete_RemovesTheSelectedFormulaAndSelectsTheNext()
    {
        this.Show(new[] { "MA(12)", "HL(5)", "Native.EMA(26)" }, () =>
        {
            this.List.SelectedIndex = 0;
            this.Get<Button>("btnDelete").PerformClick();
        });
        Assert.Equal("HL(5)#Native.EMA(26)", this.manager.CurrentFormulas);
        Assert.Equal("5", this.Get<TextBox>("tbP1").Text);
    }

    [Fact]
    public void DeleteWithNothingSelected_LeavesTheBoxesFollowingTheSelection()
    {
        this.Show(new[] { "MA(12)", "Native.EMA(26)" }, () =>
        {
            // Two formulas, three clicks: the third click comes with nothing selected and must not
            // fail.
            for (int click = 0; click < 3; click++)
            {
                this.Get<Button>("btnDelete").PerformClick();
            }
            // Index 2 is EMA; it is added with parameter 12, which the boxes then show.
            this.Get<ComboBox>("ddlFavoriteFormula").SelectedIndex = 2;
        });
        Assert.Equal("NATIVE.EMA", this.manager.CurrentFormulas);
        Assert.Equal("12", this.Get<TextBox>("tbP1").Text);
    }

    [Fact]
    public void ChoosingAFavourite_AddsIt()
    {
        this.manager.CurrentFormulas = "HL(5)";
        this.Show(null, () => this.Get<ComboBox>("ddlFavoriteFormula").SelectedIndex = 2);
        Assert.Equal("HL(5)#NATIVE.EMA", this.manager.CurrentFormulas);
        Assert.Equal("12", this.Get<TextBox>("tbP1").Text);
        // After a favourite is added, the drop-down returns to its first entry.
        Assert.Equal(0, this.Get<ComboBox>("ddlFavoriteFormula").SelectedIndex);
    }

    [Fact]
    public void More_AddsTheFormulaPicked()
    {
        // btnMore's click blocks in a modal SelectFormula dialog; this Timer still ticks inside
        // that modal loop, picks VOL and closes the dialog by setting DialogResult.
        Timer pick = new Timer { Interval = 100 };
        pick.Tick += (s, e) =>
        {
            // ToArray takes a snapshot, so closing a form does not change the collection being
            // iterated.
            foreach (SelectFormula form in Application.OpenForms.OfType<SelectFormula>().ToArray())
            {
                ListBox list = form.Controls.OfType<ListBox>().First();
                list.SelectedIndex = list.Items.Cast<FormulaBase>().ToList().FindIndex(f => f is FML.NATIVE.VOL);
                form.DialogResult = DialogResult.OK;
            }
        };
        pick.Start();
        this.Show(new[] { "MA(12)" }, () => this.Get<Button>("btnMore").PerformClick());
        pick.Dispose();
        Assert.Equal("MA(12)#NATIVE.VOL", this.manager.CurrentFormulas);
    }
}
