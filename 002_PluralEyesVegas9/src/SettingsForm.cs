/*
 * Options dialog that mirrors each settings flag in a checkbox and writes every change straight
 * back to the shared settings. It saves on each toggle rather than on OK, so closing the dialog
 * leaves nothing to cancel. The constructor loads the flags once the controls exist. Each
 * CheckedChanged handler converts the box state to 1 or 0 and saves. The reset button clears six
 * flags and turns multiprocessing on.
 */
using System;
using System.Windows.Forms;
using PluralEyesVegas9.Properties;

namespace PluralEyesVegas9 {
    public partial class SettingsForm : Form {
        public SettingsForm() {
            InitializeComponent();
            // Setting Checked to true here raises CheckedChanged, whose handler writes the same 1
            // back and saves. A stored value other than 0 or 1 shows as unchecked and is left as
            // stored.
            chronoCheckBox.Checked = Settings.Default.chronological == 1;
            levelaudioCheckBox.Checked = Settings.Default.levelaudio == 1;
            usemarkersCheckBox.Checked = Settings.Default.usemarkers == 1;
            tryreallyhardCheckBox.Checked = Settings.Default.tryreallyhard == 1;
            noquantizeCheckBox.Checked = Settings.Default.noquantize == 1;
            correctdriftCheckBox.Checked = Settings.Default.correctdrift == 1;
            useMultiprocessingCheckBox.Checked = Settings.Default.useMultiprocessing == 1;

            AcceptButton = okButton;
            // With this DialogResult set, clicking OK or pressing Enter closes a modally shown
            // form and returns OK to the caller.
            okButton.DialogResult = DialogResult.OK;
        }

        private void chronoCheckBox_CheckedChanged(object sender, EventArgs e) {
            Settings.Default.chronological = (chronoCheckBox.Checked) ? 1 : 0;
            Settings.Default.Save();
        }

        private void levelaudioCheckBox_CheckedChanged(object sender, EventArgs e) {
            Settings.Default.levelaudio = (levelaudioCheckBox.Checked) ? 1 : 0;
            Settings.Default.Save();
        }

        private void tryreallyhardCheckBox_CheckedChanged(object sender, EventArgs e) {
            Settings.Default.tryreallyhard = (tryreallyhardCheckBox.Checked) ? 1 : 0;
            Settings.Default.Save();
        }

        private void usemarkersCheckBox_CheckedChanged(object sender, EventArgs e) {
            Settings.Default.usemarkers = (usemarkersCheckBox.Checked) ? 1 : 0;
            Settings.Default.Save();
        }

        /// <summary>
        /// Unchecking a box that was checked fires its handler, which already writes 0 and saves.
        /// The explicit assignments cover boxes that were already clear.
        /// </summary>
        private void defaultsButton_Click(object sender, EventArgs e) {
            chronoCheckBox.Checked = false;
            Settings.Default.chronological = 0;
            levelaudioCheckBox.Checked = false;
            Settings.Default.levelaudio = 0;
            usemarkersCheckBox.Checked = false;
            Settings.Default.usemarkers = 0;
            tryreallyhardCheckBox.Checked = false;
            Settings.Default.tryreallyhard = 0;
            noquantizeCheckBox.Checked = false;
            Settings.Default.noquantize = 0;
            correctdriftCheckBox.Checked = false;
            Settings.Default.correctdrift = 0;
            Settings.Default.Save();

            // This runs after the Save above, so the value reaches storage through the handler's
            // own Save, which fires only when the box changes from unchecked to checked.
            useMultiprocessingCheckBox.Checked = true;
            Settings.Default.useMultiprocessing = 1;
        }

        private void noquantizeCheckBox_CheckedChanged(object sender, EventArgs e) {
            Settings.Default.noquantize = (noquantizeCheckBox.Checked) ? 1 : 0;
            Settings.Default.Save();
        }

        private void correctdriftCheckBox_CheckedChanged(object sender, EventArgs e) {
            Settings.Default.correctdrift = (correctdriftCheckBox.Checked) ? 1 : 0;
            Settings.Default.Save();
        }

        private void useMultiprocessing_CheckedChanged(object sender, EventArgs e) {
            Settings.Default.useMultiprocessing = (useMultiprocessingCheckBox.Checked) ? 1 : 0;
            Settings.Default.Save();
        }
    }
}
