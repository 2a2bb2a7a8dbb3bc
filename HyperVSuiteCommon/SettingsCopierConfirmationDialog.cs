/*
 * A fixed modal dialog that asks whether the existing settings are copied or moved to a new data
 * folder; the caller reads the choice after ShowDialog returns.
 */
using System.Drawing;
using System.Windows.Forms;

namespace Hyper_V_Suite_Common.Dialogs
{
	public enum SettingsCopierConfirmationType
	{
		CopySettings,
		MoveSettings
	}

	// Asked when the data folder changes: copy or move the existing settings to the new folder.
	public class SettingsCopierConfirmationDialog : Form
	{
		private readonly RadioButton optCopy = new RadioButton { Text = "Copy the existing settings to the new folder", Checked = true, Location = new Point(16, 16), AutoSize = true };
		private readonly RadioButton optMove = new RadioButton { Text = "Move the existing settings to the new folder", Location = new Point(16, 44), AutoSize = true };

		public SettingsCopierConfirmationDialog()
		{
			// Each button closes the modal dialog with its own DialogResult, and AcceptButton and
			// CancelButton bind them to Enter and Esc.
			var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(168, 84) };
			var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(252, 84) };
			Text = mGlob.DefaultCaption;
			ClientSize = new Size(340, 120);
			FormBorderStyle = FormBorderStyle.FixedDialog;
			StartPosition = FormStartPosition.CenterParent;
			MaximizeBox = false;
			MinimizeBox = false;
			AcceptButton = ok;
			CancelButton = cancel;
			Controls.AddRange(new Control[] { optCopy, optMove, ok, cancel });
		}

		/// <summary>
		/// Gives a choice even after Cancel, so check ShowDialog's result first; untouched, the
		/// answer is CopySettings because optCopy starts checked.
		/// </summary>
		public SettingsCopierConfirmationType SettingsCopierConfirmationDialogResult
		{
			get { return optMove.Checked ? SettingsCopierConfirmationType.MoveSettings : SettingsCopierConfirmationType.CopySettings; }
		}
	}
}
