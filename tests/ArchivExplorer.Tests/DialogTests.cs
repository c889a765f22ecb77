/*
 * Tests each dialog by passing UiDriver.Drive two things: a function that shows the dialog
 * modally, and a callback that acts on each form shown. An optional third argument is the answer
 * for prompts, and Drive returns the texts of the messages shown. xUnit builds a new instance of
 * this class for each test. So each test gets its own proxy, logged in by the constructor, and the
 * Dialog helper binds every FieldDialog to that proxy and the Invoices cabinet. Assertions after
 * Drive read what the dialog kept once it closed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using Telmevio.Controls.Dialogs;
using Telmevio.Docuware;
using Telmevio.Docuware.Controls;
using Telmevio.Docuware.PlatformServices;
using Telmevio.Docuware.Validation;
using Xunit;

namespace ArchivExplorer.Tests
{
    /// <summary>The dialogs of Telmevio.Controls and Telmevio.Docuware, each driven through its own public members under Xvfb.</summary>
    public class DialogTests : TestServer
    {
        /// <summary>
        /// The three dialog ids used below: for searching (with search set), for editing index
        /// data, and for storing.
        /// </summary>
        private const string QuickSearch = "a1b2c3d4-1001-4000-8000-000000000011";
        private const string ResultList = "i_a1b2c3d4-2000-4000-8000-000000000011";
        private const string Store = "a1b2c3d4-3000-4000-8000-000000000011";
        private readonly PlatformServicesProxy _proxy = new PlatformServicesProxy { DocuwareServer = "dwserver", UserName = "admin", Password = "admin" };

        public DialogTests()
        {
            // Runs before every test body, so the document reads and the dialogs below work on a
            // logged-in proxy.
            _proxy.Login("");
        }

        /// <summary>
        /// The dialog reads its fields through the shared proxy from the Invoices cabinet. The
        /// preset values are shown when the form opens, as the COMPANY check in the search test
        /// confirms.
        /// </summary>
        private FieldDialog Dialog(string dialogId, bool search, MetadataCollection preset)
        {
            return new FieldDialog { DmsProxy = _proxy, FileCabinetId = Invoices.ToString(), DialogId = dialogId, IsSearchDialog = search, PresetFieldContent = preset };
        }

        [Fact]
        public void SearchDialogOffersSelectListsAndCommitsTheFilledFields()
        {
            var dialog = Dialog(QuickSearch, true, Values("COMPANY", "Müller GmbH"));
            List<string> offered = null;
            UiDriver.Drive(() => dialog.ShowDialog(), form =>
            {
                Assert.Equal("Müller GmbH", form.Field("COMPANY").LeftValue);
                // Reset empties the preset field, so the value committed later is the typed one,
                // not the preset.
                form.Press("btnReset");
                Assert.Equal("", form.Field("COMPANY").LeftValue);
                form.Field("COMPANY").LeftValue = "Weber AG";
                var number = form.Field("DOCNO");
                // Making DOCNO selective gives it exactly one MRUEdit. Dropping that list down
                // fills its items, which the test reads while open and then closes.
                number.IsSelective = true;
                var list = number.Controls.OfType<MRUEdit>().Single();
                list.DroppedDown = true;
                offered = list.Items.Cast<string>().ToList();
                list.DroppedDown = false;
                // The first offered entry is committed; the final assertion expects it to be
                // RE-1002.
                number.LeftValue = offered[0];
                form.Press("btnCommit");
            });
            Assert.Equal(FieldDialogResult.Commit, dialog.Result);
            Assert.Equal(9, offered.Count);
            // The commit holds just the two fields filled here, COMPANY before DOCNO; the other
            // fields of the search dialog do not appear.
            Assert.Equal(new[] { "COMPANY=Weber AG", "DOCNO=RE-1002" }, dialog.CommitedFieldContent.Select(m => m.FieldName + "=" + m.FieldValue));
        }

        [Fact]
        public void IndexOfOneDocumentShowsItsSystemFieldsAndKeepsEmptyFields()
        {
            // Document 4 both presets the fields, through its metadata, and supplies the system
            // fields, through Document.
            var document = _proxy.GetDocumentFromFileCabinet(Invoices, 4);
            var dialog = Dialog(ResultList, false, document.MetadataList);
            dialog.Document = document;
            dialog.SystemFieldsVisible = true;
            // With this checked, an empty field still comes back in the commit with an empty
            // value, as the KEYWORDS assertion shows.
            dialog.IgnoreEmptyEntriesChecked = true;
            List<string> system = null;
            UiDriver.Drive(() => dialog.ShowDialog(), form =>
            {
                // System field values are read from the second panel of the split container. Among
                // them the test expects the document id 4, the value 2 and the user admin.
                system = form.Find<SplitContainerControl>("systemfieldsContainerControl").Panel2.Controls.OfType<FieldControl>().Select(f => f.LeftValue).ToList();
                form.Field("NOTES").LeftValue = "checked";
                form.Press("btnCommit");
            });
            Assert.Contains("4", system);
            Assert.Contains("2", system);
            Assert.Contains("admin", system);
            Assert.Equal("checked", dialog.CommitedFieldContent["NOTES"].FieldValue);
            Assert.Equal("", dialog.CommitedFieldContent["KEYWORDS"].FieldValue);
        }

        [Fact]
        public void IndexOfSeveralDocumentsPresetsOnlyCommonValues()
        {
            // The intersection of documents 2 and 6 keeps what they share: COMPANY stays Weber AG,
            // while DOCTYPE is shown empty.
            var common = MetadataCollection.GetIntersectingCollection(new[] { 2, 6 }.Select(id => _proxy.GetDocumentFromFileCabinet(Invoices, id).MetadataList).ToList());
            var dialog = Dialog(ResultList, false, common);
            dialog.IgnoredFields = new List<string> { "DOCNO" };
            UiDriver.Drive(() => dialog.ShowDialog(), form =>
            {
                // An ignored field gets no control, so looking it up throws.
                Assert.Throws<InvalidOperationException>(() => form.Field("DOCNO"));
                Assert.Equal(("Weber AG", ""), (form.Field("COMPANY").LeftValue, form.Field("DOCTYPE").LeftValue));
                form.Press("btnCommit");
            });
            Assert.Equal("Weber AG", dialog.CommitedFieldContent["COMPANY"].FieldValue);
            // Here an empty field is left out of the commit, unlike in the single-document test
            // with empty entries kept.
            Assert.False(dialog.CommitedFieldContent.Contains("DOCTYPE"));
        }

        /// <summary>
        /// Commit-all closes without a prompt, so None is passed and no message is expected. Cancel
        /// with the abort-all prompt enabled asks once: Yes gives Abort and No gives AbortCurrent.
        /// </summary>
        [Theory]
        [InlineData("btnCommitAll", DialogResult.None, FieldDialogResult.CommitAll)]
        [InlineData("btnCancel", DialogResult.Yes, FieldDialogResult.Abort)]
        [InlineData("btnCancel", DialogResult.No, FieldDialogResult.AbortCurrent)]
        public void StoreDialogForSeveralFilesAnswersAsTheStoreLoopExpects(string button, DialogResult abortAll, FieldDialogResult expected)
        {
            var dialog = Dialog(Store, false, Values("COMPANY", "Neu AG"));
            dialog.CommitAllButtonVisible = true;
            dialog.AbortAllPromptEnabled = true;
            var texts = UiDriver.Drive(() => dialog.ShowDialog(), form => form.Press(button), abortAll);
            Assert.Equal(expected, dialog.Result);
            // One message text is collected when the abort-all question was shown, none otherwise.
            Assert.Equal(abortAll == DialogResult.None ? 0 : 1, texts.Count);
        }

        [Fact]
        public void DocumentEditingDialogAppendsAttachedFilesAndRefusesNone()
        {
            // Each file holds its own path as content. The dialog starts with the first two, and
            // the third is added through the file dialog.
            string[] files = Enumerable.Range(1, 3).Select(i => Path.Combine(Root, $"page{i}.txt")).ToArray();
            foreach (var file in files)
                File.WriteAllText(file, file);
            var dialog = new DocumentEditingDialog { DeletePagesEnabled = false, ReorderPagesEnabled = false };
            dialog.SetDocumentFiles(files.Take(2), false);
            // The callback runs for each form shown: the editing dialog first, then the open-file
            // dialog that btnAttachDocument raises.
            UiDriver.Drive(() => dialog.ShowDialog(), form =>
            {
                if (form is DocumentEditingDialog)
                {
                    form.Press("btnAttachDocument");
                    form.Press("btnOk");
                    return;
                }
                // The file dialog: the name typed into its name box, then Open.
                UiDriver.AllControls(form).OfType<ComboBox>().First(c => c.DropDownStyle == ComboBoxStyle.DropDown && c.GetType() == typeof(ComboBox)).Text = files[2];
                // Ampersands are stripped because a button caption may carry a mnemonic marker.
                UiDriver.AllControls(form).OfType<Button>().First(b => b.Text.Replace("&", "") == "Open").PerformClick();
            });
            Assert.Equal(DialogResult.OK, dialog.DialogResult);
            // The attached file is appended after the two the dialog started with, so all three
            // come back in order.
            Assert.Equal(files, dialog.GetDocumentFiles());

            var empty = new DocumentEditingDialog();
            // OK with no files shows one message, and Cancel then closes the dialog; Drive returns
            // the message text checked below.
            var texts = UiDriver.Drive(() => empty.ShowDialog(), form => { form.Press("btnOk"); form.Press("btnCancel"); });
            Assert.Equal(new[] { "A document needs at least one file." }, texts);
        }

        [Fact]
        public void DocumentChangedDialogOffersAVersionNotBelowTheCurrent()
        {
            // The current version is 1.0 and the offered one 2.0, in Version mode.
            var dialog = new DocumentChangedDialog(new DocumentVersion(1, 0), new DocumentVersion(2, 0), DocumentChangedDialogMode.Version) { FileName = "RE-1001.pdf" };
            string shownCurrent = null;
            UiDriver.Drive(() => dialog.ShowDialog(), form =>
            {
                shownCurrent = form.Find<TextEdit>("txtCurrentMajor").Text + "." + form.Find<TextEdit>("txtCurrentMinor").Text;
                var major = form.Find<SpinEdit>("spinMajor");
                Assert.Equal(2, major.Value);
                // Setting the major spin to 0 is undone, because the spin keeps its lower bound at
                // the offered 2.
                major.Value = 0;
                Assert.Equal(2, major.Value);
                // Per the later assertion, this makes the new version the current one with its
                // minor raised: 1.0 becomes 1.1, whatever the spin showed.
                form.Press("btnIncrementMinor");
                form.Find<MemoEdit>("txtComment").Text = "small fix";
                ((Button)form.AcceptButton).PerformClick();
            });
            Assert.Equal("1.0", shownCurrent);
            Assert.Equal(DocumentChangedDialogResult.NewVersion, dialog.Result);
            Assert.Equal(("1.1", "small fix"), (dialog.NewVersion.ToString(), dialog.NewVersion.Comment));
            // The control made with a version shows it, and hands it back with its comment.
            var control = new DocumentVersionControl(new DocumentVersion(1, 2, "note"));
            Assert.Equal(("1.2", "note"), (control.Version.ToString(), control.Version.Comment));
        }

        [Fact]
        public void InputDialogKeepsOkOffBelowTheMinimumLength()
        {
            // The preset "ab" has two characters, below the minimum of 3, so OK starts disabled;
            // typing "abc" enables it.
            var dialog = new InputDialog("Name", "New name:", "ab") { MinimumLength = 3 };
            UiDriver.Drive(() => dialog.ShowDialog(), form =>
            {
                Assert.False(form.Find<SimpleButton>("btnOk").Enabled);
                form.Find<TextEdit>("txtInput").Text = "abc";
                form.Press("btnOk");
            });
            Assert.Equal((DialogResult.OK, "abc"), (dialog.DialogResult, dialog.Value));
        }

        /// <summary>
        /// The base is 1.0, and a row is valid when "base operator chosen" holds. LessOrEqual: 1.0
        /// ≤ 1.0 is true, 1.0 ≤ 0.9 is false. Greater: 1.0 &gt; 2.0 is false.
        /// </summary>
        [Theory]
        [InlineData(ConditionOperatorCase.LessOrEqual, 1, 0, true)]
        [InlineData(ConditionOperatorCase.LessOrEqual, 0, 9, false)]
        [InlineData(ConditionOperatorCase.Greater, 2, 0, false)]
        [InlineData(ConditionOperatorCase.Equals, 1, 0, true)]
        [InlineData(ConditionOperatorCase.NotEquals, 1, 0, false)]
        public void VersionRuleComparesTheBaseWithTheChosenVersion(ConditionOperatorCase op, int major, int minor, bool valid)
        {
            // The test's own enum is mapped onto the DevExpress ConditionOperator by name. Each
            // member name must therefore exist in that enum, or Enum.Parse throws.
            var rule = new DocumentVersionValidationRule { ConditionOperator = (DevExpress.XtraEditors.DXErrorProvider.ConditionOperator)Enum.Parse(typeof(DevExpress.XtraEditors.DXErrorProvider.ConditionOperator), op.ToString()), ComparisonBaseValue = new DocumentVersion(1, 0) };
            // The chosen version reaches the rule through the control's Tag; null is passed as the
            // second argument.
            Assert.Equal(valid, rule.Validate(new Control { Tag = new DocumentVersion(major, minor) }, null));
        }

        public enum ConditionOperatorCase { LessOrEqual, Greater, Equals, NotEquals }
    }
}
