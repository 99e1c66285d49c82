using System.Drawing;
using System.Windows.Forms;

namespace PluralEyesVegas9 {
    partial class SettingsForm {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code
        private void InitializeComponent() {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SettingsForm));
            this.chronoCheckBox = new System.Windows.Forms.CheckBox();
            this.levelaudioCheckBox = new System.Windows.Forms.CheckBox();
            this.usemarkersCheckBox = new System.Windows.Forms.CheckBox();
            this.defaultsButton = new System.Windows.Forms.Button();
            this.tryreallyhardCheckBox = new System.Windows.Forms.CheckBox();
            this.okButton = new System.Windows.Forms.Button();
            this.noquantizeCheckBox = new System.Windows.Forms.CheckBox();
            this.correctdriftCheckBox = new System.Windows.Forms.CheckBox();
            this.useMultiprocessingCheckBox = new System.Windows.Forms.CheckBox();
            this.SuspendLayout();
            // 
            // chronoCheckBox
            // 
            this.chronoCheckBox.AutoSize = true;
            this.chronoCheckBox.Location = new System.Drawing.Point(12, 12);
            this.chronoCheckBox.Name = "chronoCheckBox";
            this.chronoCheckBox.Size = new System.Drawing.Size(181, 17);
            this.chronoCheckBox.TabIndex = 1;
            this.chronoCheckBox.Text = "Events are in chronological order";
            this.chronoCheckBox.UseVisualStyleBackColor = true;
            this.chronoCheckBox.CheckedChanged += new System.EventHandler(this.chronoCheckBox_CheckedChanged);
            // 
            // levelaudioCheckBox
            // 
            this.levelaudioCheckBox.AutoSize = true;
            this.levelaudioCheckBox.Location = new System.Drawing.Point(12, 35);
            this.levelaudioCheckBox.Name = "levelaudioCheckBox";
            this.levelaudioCheckBox.Size = new System.Drawing.Size(81, 17);
            this.levelaudioCheckBox.TabIndex = 2;
            this.levelaudioCheckBox.Text = "Level audio";
            this.levelaudioCheckBox.UseVisualStyleBackColor = true;
            this.levelaudioCheckBox.CheckedChanged += new System.EventHandler(this.levelaudioCheckBox_CheckedChanged);
            // 
            // usemarkersCheckBox
            // 
            this.usemarkersCheckBox.AutoSize = true;
            this.usemarkersCheckBox.Location = new System.Drawing.Point(12, 58);
            this.usemarkersCheckBox.Name = "usemarkersCheckBox";
            this.usemarkersCheckBox.Size = new System.Drawing.Size(116, 17);
            this.usemarkersCheckBox.TabIndex = 3;
            this.usemarkersCheckBox.Text = "Use media markers";
            this.usemarkersCheckBox.UseVisualStyleBackColor = true;
            this.usemarkersCheckBox.CheckedChanged += new System.EventHandler(this.usemarkersCheckBox_CheckedChanged);
            // 
            // defaultsButton
            // 
            this.defaultsButton.Location = new System.Drawing.Point(102, 184);
            this.defaultsButton.Name = "defaultsButton";
            this.defaultsButton.Size = new System.Drawing.Size(75, 23);
            this.defaultsButton.TabIndex = 5;
            this.defaultsButton.Text = "Reset All";
            this.defaultsButton.UseVisualStyleBackColor = true;
            this.defaultsButton.Click += new System.EventHandler(this.defaultsButton_Click);
            // 
            // tryreallyhardCheckBox
            // 
            this.tryreallyhardCheckBox.AutoSize = true;
            this.tryreallyhardCheckBox.Location = new System.Drawing.Point(12, 81);
            this.tryreallyhardCheckBox.Name = "tryreallyhardCheckBox";
            this.tryreallyhardCheckBox.Size = new System.Drawing.Size(92, 17);
            this.tryreallyhardCheckBox.TabIndex = 4;
            this.tryreallyhardCheckBox.Text = "Try really hard";
            this.tryreallyhardCheckBox.UseVisualStyleBackColor = true;
            this.tryreallyhardCheckBox.CheckedChanged += new System.EventHandler(this.tryreallyhardCheckBox_CheckedChanged);
            // 
            // okButton
            // 
            this.okButton.Location = new System.Drawing.Point(183, 184);
            this.okButton.Name = "okButton";
            this.okButton.Size = new System.Drawing.Size(75, 23);
            this.okButton.TabIndex = 6;
            this.okButton.Text = "OK";
            this.okButton.UseVisualStyleBackColor = true;
            // 
            // noquantizeCheckBox
            // 
            this.noquantizeCheckBox.AutoSize = true;
            this.noquantizeCheckBox.Location = new System.Drawing.Point(12, 104);
            this.noquantizeCheckBox.Name = "noquantizeCheckBox";
            this.noquantizeCheckBox.Size = new System.Drawing.Size(160, 17);
            this.noquantizeCheckBox.TabIndex = 7;
            this.noquantizeCheckBox.Text = "Allow subframe audio offsets";
            this.noquantizeCheckBox.UseVisualStyleBackColor = true;
            this.noquantizeCheckBox.CheckedChanged += new System.EventHandler(this.noquantizeCheckBox_CheckedChanged);
            // 
            // correctdriftCheckBox
            // 
            this.correctdriftCheckBox.AutoSize = true;
            this.correctdriftCheckBox.Location = new System.Drawing.Point(12, 150);
            this.correctdriftCheckBox.Name = "correctdriftCheckBox";
            this.correctdriftCheckBox.Size = new System.Drawing.Size(80, 17);
            this.correctdriftCheckBox.TabIndex = 8;
            this.correctdriftCheckBox.Text = "Correct drift";
            this.correctdriftCheckBox.UseVisualStyleBackColor = true;
            this.correctdriftCheckBox.Visible = false;
            this.correctdriftCheckBox.CheckedChanged += new System.EventHandler(this.correctdriftCheckBox_CheckedChanged);
            // 
            // useMultiprocessingCheckBox
            // 
            this.useMultiprocessingCheckBox.AutoSize = true;
            this.useMultiprocessingCheckBox.Location = new System.Drawing.Point(12, 127);
            this.useMultiprocessingCheckBox.Name = "useMultiprocessingCheckBox";
            this.useMultiprocessingCheckBox.Size = new System.Drawing.Size(134, 17);
            this.useMultiprocessingCheckBox.TabIndex = 9;
            this.useMultiprocessingCheckBox.Text = "Enable multiprocessing";
            this.useMultiprocessingCheckBox.UseVisualStyleBackColor = true;
            this.useMultiprocessingCheckBox.CheckedChanged += new System.EventHandler(this.useMultiprocessing_CheckedChanged);
            // 
            // SettingsForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(269, 221);
            this.Controls.Add(this.useMultiprocessingCheckBox);
            this.Controls.Add(this.correctdriftCheckBox);
            this.Controls.Add(this.noquantizeCheckBox);
            this.Controls.Add(this.okButton);
            this.Controls.Add(this.tryreallyhardCheckBox);
            this.Controls.Add(this.defaultsButton);
            this.Controls.Add(this.usemarkersCheckBox);
            this.Controls.Add(this.levelaudioCheckBox);
            this.Controls.Add(this.chronoCheckBox);
            this.HelpButton = true;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "SettingsForm";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "PluralEyes Options";
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        private System.Windows.Forms.CheckBox chronoCheckBox;
        private System.Windows.Forms.CheckBox levelaudioCheckBox;
        private System.Windows.Forms.CheckBox usemarkersCheckBox;
        private System.Windows.Forms.Button defaultsButton;
        private System.Windows.Forms.CheckBox tryreallyhardCheckBox;
        private System.Windows.Forms.Button okButton;
        private System.Windows.Forms.CheckBox noquantizeCheckBox;
        private System.Windows.Forms.CheckBox correctdriftCheckBox;
        private System.Windows.Forms.CheckBox useMultiprocessingCheckBox;
    }
}
