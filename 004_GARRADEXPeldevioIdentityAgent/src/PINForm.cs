/*
 * Runs the smart card PIN dialog. The constructor reads configuration to decide whether the
 * training and credential persistence checkboxes are shown. Callers then switch the form between
 * PIN entry (CardInserted, ApplicationCardInserted) and an "insert card" panel (CardRequested).
 * AddCardSubject records the card subject and reader name, and those values go out with the PIN in
 * the PinEntered event when OK is pressed, so it must be called before OK for them to be non-null.
 * Cancel and the window close box both hide the form and raise Cancelled; the form is never
 * actually closed, so it can be shown again.
 */
using System;
using System.Drawing;
using System.Security.Cryptography.X509Certificates;
using System.Windows.Forms;

using GARRADEX.PeldevioCrossCutter;
using GARRADEX.PeldevioIdentityAgent.UI;
using GARRADEX.PeldevioIdentityAgent.Resources;

namespace GARRADEX.PeldevioIdentityAgent
{
    // we provide a seam on the form, so that we can enable testing the form. 
    // Forms cannot run in a test suite unless a UI thread exists, and TestStack.SuccinctUi is unreliable in this area.
    // see wrapping the form here, and just having the form event loop wrapped with a thin event pump is much easier.
    public class PinForm : Form, IPinForm
    {
        /// <summary>
        /// Lets AddCardSubject call itself again on the UI thread through Invoke.
        /// </summary>
        public delegate void AddCardSubjectDelegate(string cardSubjectDN, string readerName);
        /// <summary>
        /// Lets RemoveCardSubject call itself again on the UI thread through Invoke.
        /// </summary>
        public delegate void voidDelegateString(string s);

        /// <summary>
        /// Backing multicast lists for PinEntered and Cancelled; each is null while it has no
        /// subscribers.
        /// </summary>
        private EventHandler<PinEnteredEventArgs> pinEnteredSubscribers;
        private EventHandler cancelledSubscribers;

        /// <summary>
        /// Paired with CardSubject: set by AddCardSubject, cleared by RemoveCardSubject, and copied
        /// into PinEnteredEventArgs.
        /// </summary>
        private string readerName;

        public PinForm()
            : this(false)
        {
        }

        
        /// <summary>
        /// allowedPersistChoice only sets Enabled on the persistence checkbox; whether it is
        /// visible comes from configuration. The parameterless constructor passes false, so a shown
        /// checkbox is greyed out.
        /// </summary>
        public PinForm(bool allowedPersistChoice)
        {
            InitializeComponent();

            // Hidden at first; it becomes visible only when the PIN field is disabled, as in
            // CardRequested.
            appRequestPanel.Visible = false;

            this.Text = UserInterfaceStrings.AppTitle;
            if (!DesignMode)
            {
                FormClosing += PinForm_FormClosing;
                Icon = Icons.chip;
                pictureBox1.Image = Icons.pin;
            }

            labelMainCaption.Text = UserInterfaceStrings.PinFormTitle;

            linkLabelTermsAndConditions.Text = UserInterfaceStrings.PinFormBody;
            // The link starts where the link text occurs inside the body, e.g. body "Read the
            // terms here" with link "terms" gives start 9, length 5, so the body string must
            // contain the link string.
            linkLabelTermsAndConditions.LinkArea = new LinkArea(linkLabelTermsAndConditions.Text.IndexOf(UserInterfaceStrings.PinFormLink), UserInterfaceStrings.PinFormLink.Length);

            txtPin.WatermarkText = UserInterfaceStrings.PinFormWatermark;

            checkBoxCacheCredentials.Text = UserInterfaceStrings.PinFormPersistenceOption;

            toolTip1.ToolTipTitle = UserInterfaceStrings.AppTitle;

            appRequestWhyTextLabel.Text = UserInterfaceStrings.PinFormAppRequestWhyText;
            insertSmartCardLabel.Text = UserInterfaceStrings.InsertSmartCard;

            // Moves the panel from its designer position (528, 70) to sit over the PIN entry area.
            appRequestPanel.Location = new Point(90, 90);

            // SetPersistanceMode runs second and always sets the OK tooltip to PinFormOKToolTip,
            // so that text is the one that stays.
            SetTrainingMode();
            SetPersistanceMode();

            // Checks the Checked states, not visibility: with persistence unchecked and training
            // checked, the training box moves into the persistence box's left slot.
            if (!(checkBoxCacheCredentials.Checked) && (checkBoxTrainingMode.Checked))
            {
                checkBoxTrainingMode.Left = checkBoxCacheCredentials.Left;
            }

            ResizeTextFields();
            // Set after SetPersistanceMode, so Checked is still loaded from configuration even
            // when the box is disabled.
            checkBoxCacheCredentials.Enabled = allowedPersistChoice;
        }

        /// <summary>
        /// Changes the font size of the main title in the PIN form based on the Configuration.
        /// </summary>
        private void ResizeTextFields()
        {
            // The Font(string, float) constructor takes the configured size in points.
            Font largeFont = new Font(ConfigReader.GetString(ConfigurationKeys.TitleFontName), ConfigReader.GetInt32(ConfigurationKeys.TitleFontSize));
            labelMainCaption.Font = largeFont;
            labelMainCaption.Left = 90;

            // Every other control keeps the form's font family (Segoe UI from the designer) but
            // gets a fixed point size.
            linkLabelTermsAndConditions.Font = new Font(Font.FontFamily, (float)10);
            btnOK.Font = new Font(Font.FontFamily, (float)10);
            btnCancel.Font = new Font(Font.FontFamily, (float)10);
            txtPin.Font = new Font(Font.FontFamily, (float)11);
            errorLabel.Font = new Font(Font.FontFamily, (float)10);
            appRequestWhyTextLabel.Font = new Font(Font.FontFamily, (float)10);
            insertSmartCardLabel.Font = new Font(Font.FontFamily, (float)10, FontStyle.Italic);
        }

        /// <summary>
        /// Setting Checked raises CheckedChanged only when the value changes, and that handler
        /// writes the same value back to PersistenceCredentials.
        /// </summary>
        private void SetPersistanceMode()
        {
            // When the option is off, Checked is left untouched; BtnOK_Click still reports
            // CacheCredentials false because it also requires Visible.
            if (ConfigReader.GetBool(ConfigurationKeys.EnablePersistenceOption))
            {
                checkBoxCacheCredentials.Visible = true;
                checkBoxCacheCredentials.Checked = ConfigReader.GetBool(ConfigurationKeys.PersistenceCredentials);
            }
            else
                checkBoxCacheCredentials.Visible = false;

            toolTip1.SetToolTip(btnOK, UserInterfaceStrings.PinFormOKToolTip);
        }

        private void SetTrainingMode()
        {
            // Visibility matters later: BtnOK_Click reports TrainingMode only when this box is
            // visible and checked.
            if (ConfigReader.GetBool(ConfigurationKeys.EnableTrainingOption))
            {
                checkBoxTrainingMode.Visible = true;
                toolTip1.SetToolTip(btnOK, UserInterfaceStrings.PinFormOKToolTipTraining);
            }
            else
            {
                checkBoxTrainingMode.Visible = false;
                toolTip1.SetToolTip(btnOK, UserInterfaceStrings.PinFormOKToolTip);
            }

        }


        /// <summary>
        /// Lock-free accessors: read the list, build a new combined delegate, and store it only if
        /// the field still holds the value that was read; otherwise retry. Concurrent add and
        /// remove calls therefore cannot overwrite each other's changes.
        /// </summary>
        public event EventHandler<PinEnteredEventArgs> PinEntered
        {
            add
            {
                EventHandler<PinEnteredEventArgs> current;
                EventHandler<PinEnteredEventArgs> value2;
                do
                {
                    current = pinEnteredSubscribers;

                    value2 = (EventHandler<PinEnteredEventArgs>)Delegate.Combine(current, value);
                } while (System.Threading.Interlocked.CompareExchange(ref pinEnteredSubscribers, value2, current) != current);
            }
            // Removing a handler that isn't subscribed leaves the list unchanged; removing the
            // last one stores null.
            remove
            {
                EventHandler<PinEnteredEventArgs> current;
                EventHandler<PinEnteredEventArgs> value2;
                do
                {
                    current = pinEnteredSubscribers;

                    value2 = (EventHandler<PinEnteredEventArgs>)Delegate.Remove(current, value);
                } while (System.Threading.Interlocked.CompareExchange(ref pinEnteredSubscribers, value2, current) != current);
            }
        }

        /// <summary>
        /// Same compare-and-swap pattern as PinEntered, on cancelledSubscribers.
        /// </summary>
        public event EventHandler Cancelled
        {
            add
            {
                EventHandler current;
                EventHandler value2;
                do
                {
                    current = cancelledSubscribers;

                    value2 = (EventHandler)Delegate.Combine(current, value);
                } while (System.Threading.Interlocked.CompareExchange(ref cancelledSubscribers, value2, current) != current);
            }
            remove
            {
                EventHandler current;
                EventHandler value2;
                do
                {
                    current = cancelledSubscribers;

                    value2 = (EventHandler)Delegate.Remove(current, value);
                } while (System.Threading.Interlocked.CompareExchange(ref cancelledSubscribers, value2, current) != current);
            }
        }

        /// <summary>
        /// Resets the form for PIN entry: re-reads the persistence setting, restores the title,
        /// enables and empties the PIN field, hides the request panel, then shows and focuses the
        /// window.
        /// </summary>
        public void CardInserted()
        {
            SetPersistanceMode();
            labelMainCaption.Text = UserInterfaceStrings.PinFormTitle;
            txtPin.Enabled = true;

            txtPin.Text = string.Empty;

            // The panel is visible exactly when the PIN field is disabled; here it is always
            // hidden.
            appRequestPanel.Visible = !txtPin.Enabled;

            InitialiseDisplay();
        }

        public string CardSubject
        {
            get;
            protected set;
        }

        //function added as a temporary measure whilst working through multiple card issues
        public void AddCardSubject(string cardSubjectDN, string readerName)
        {
            // When called from a non-UI thread, re-enters synchronously on the UI thread through
            // Invoke and returns, so the fields are only written on the UI thread.
            if (InvokeRequired)
            {
                this.Invoke(new AddCardSubjectDelegate(AddCardSubject), new object[] { cardSubjectDN, readerName });
                return;
            }
            CardSubject = cardSubjectDN;
            this.readerName = readerName;

        }
        //function added as a temporary measure whilst working through multiple card issues
        public void RemoveCardSubject(string name)
        {
            // Same marshalling as AddCardSubject; both fields are cleared whatever name is passed.
            if (InvokeRequired)
            {
                this.Invoke(new voidDelegateString(RemoveCardSubject), new object[] { name });
                return;
            }

            CardSubject = null;
            readerName = null;
        }

        /// <summary>
        /// Like CardInserted, but with the SmartCardRequested caption and without re-reading the
        /// persistence setting.
        /// </summary>
        public void ApplicationCardInserted()
        {
            labelMainCaption.Text = UserInterfaceStrings.SmartCardRequested;
            txtPin.Enabled = true;

            txtPin.Text = string.Empty;

            appRequestPanel.Visible = !txtPin.Enabled;
            InitialiseDisplay();
        }

        public void CardRequested()
        {

            // Activation hacks

            InitialiseDisplay();

            // Must come after InitialiseDisplay, which clears and hides errorLabel; in the other
            // order the request message would be wiped.
            errorLabel.Visible = true;
            errorLabel.Text = UserInterfaceStrings.SmartCardRequested;


            // Disabling the field makes the next line show the insert-card panel.
            txtPin.Enabled = false;
            txtPin.Text = string.Empty;

            appRequestPanel.Visible = !txtPin.Enabled;
        }

        /// <summary>
        /// Clearing the text fires TxtPin_TextChanged, which disables OK until the user types
        /// again.
        /// </summary>
        public void ShowWithError(string errorMessage)
        {
            this.Show();

            // we actually use this screen for basic error reporting in guise of input.
            txtPin.Text = string.Empty;

            // if the user ignores the error message, we don't want the errored value prepopulated in the PIN field.
            txtPin.Focus();

            errorLabel.Visible = true;
            errorLabel.ForeColor = Color.Red;
            errorLabel.Text = errorMessage;

        }

        /// <summary>
        /// Unlike ShowWithError, this doesn't show or focus the form; it only updates the label.
        /// </summary>
        public void ShowErrorMessage(string errorMessage)
        {
            errorLabel.Visible = true;
            errorLabel.ForeColor = Color.Red;
            errorLabel.Text = errorMessage;
        }

        public void ShowMessage(string errorMessage)
        {
            // Blue marks an informational message, as opposed to the red used for errors.
            errorLabel.Visible = true;
            errorLabel.ForeColor = Color.Blue;
            errorLabel.Text = errorMessage;
        }

        /// <summary>
        /// Only hides; subject, reader and PIN field are left as they are.
        /// </summary>
        public void CardRemoved()
        {
            // interim fix, ensure our form is hidden
            if (Visible)
                this.Hide();
        }

        private void BtnOK_Click(object sender, EventArgs e)
        {
            // The field is cleared at once so the PIN does not remain in the control. A
            // whitespace-only entry such as "   " trims to empty and gets the tooltip instead.
            string pin = txtPin.Text.Trim();
            txtPin.Text = string.Empty;
            if (string.IsNullOrEmpty(pin))
            {
                toolTip1.ToolTipTitle = UserInterfaceStrings.AppTitle;
                // ToolTip.Show takes its duration in milliseconds; the setting is in seconds.
                toolTip1.Show(UserInterfaceStrings.PinNotEntered, txtPin, ConfigReader.GetInt32(ConfigurationKeys.ToolTipDurationInSeconds) * 1000);
                return;
            }

            // the GUI event loop clears this invokable list, but avoid potential NRE in auto invoke.
            // while we cannot assert btnOk.enabled=false, we can assert that the class is dropping back to ready for card.
            if (pinEnteredSubscribers == null)
                return;

            // CardSubject and readerName are null if AddCardSubject was never called or
            // RemoveCardSubject ran since.
            string cardToken = this.CardSubject;
            PinEnteredEventArgs eventArgs = new PinEnteredEventArgs()
            {
                CardSubject = cardToken,
                ReaderName = readerName,
                Pin = pin,
                TrainingMode = (checkBoxTrainingMode.Visible && checkBoxTrainingMode.Checked),
                CacheCredentials = checkBoxCacheCredentials.Visible && checkBoxCacheCredentials.Checked
            };
            // Subscribers run synchronously on the UI thread; the form stays visible unless a
            // subscriber hides it.
            pinEnteredSubscribers.Invoke(this, eventArgs);
        }

        private void BtnCancel_Click(object sender, EventArgs e)
        {
            // Hides before raising Cancelled, so subscribers see the form already hidden.
            Hide();
            txtPin.Text = string.Empty;

            if (cancelledSubscribers != null)
                cancelledSubscribers(this, new EventArgs());
        }

        // called when the [x] is clicked to close the form.
        private void PinForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Routes the close box, and IForm.Close, into the same hide, clear and notify path as
            // Cancel.
            this.BtnCancel_Click(this, new EventArgs());
            // cancel the close as we really aren't closing.
            e.Cancel = true;
        }

        private void PinForm_Shown(object sender, EventArgs e)
        {
            // Shown fires only on the first display; later displays set focus in InitialiseDisplay
            // or ShowWithError.
            txtPin.Focus();
        }

        private void TxtPin_TextChanged(object sender, EventArgs e)
        {
            // OK is enabled for any non-empty text, including spaces; BtnOK_Click rejects those
            // after trimming.
            if (txtPin.Text.Equals(string.Empty))
            {
                btnOK.Enabled = false;
                return;
            }

            btnOK.Enabled = true;
        }

        /// <summary>
        /// Force the window to be focusable, clear the error, call Show to display a non modal dialog, focus our window, focus in pin field.
        /// </summary>
        private void InitialiseDisplay()
        {
            errorLabel.Text = String.Empty;
            // TopMost, Activate, Show and BringToFront together push the non-modal form in front
            // of other windows before focus goes to the PIN field.
            this.TopMost = true;
            this.Activate();
            this.Show();
            this.BringToFront();

            // focus
            txtPin.Focus();
            txtPin.SelectionLength = 0;
            errorLabel.Visible = false;

            // Final step by window handle so the form takes the foreground even when this process
            // did not have it.
            NativeMethods.SetForegroundWindow(this.Handle);
        }

        private void linkLabelTermsAndConditions_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // The link target comes from configuration, not from the label text.
            string underlyingLink = ConfigReader.GetString(ConfigurationKeys.TermsAndConditionsURL);

            StateManager.LaunchURI(underlyingLink, ConfigurationKeys.LaunchURIPathDefault);
        }

        private void checkBoxCacheCredentials_CheckedChanged(object sender, EventArgs e)
        {
            // Writes on every change, so a user click is persisted at once; the cast assumes only
            // this checkbox is wired here.
            ConfigReader.Set(ConfigurationKeys.PersistenceCredentials, ((CheckBox)sender).Checked);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Owns toolTip1, so Dispose releases it through this container.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private GARRADEX.PeldevioIdentityAgent.UI.WatermarkTextBox txtPin;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.Windows.Forms.Label labelMainCaption;
        private System.Windows.Forms.LinkLabel linkLabelTermsAndConditions;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.CheckBox checkBoxTrainingMode;
        private System.Windows.Forms.CheckBox checkBoxCacheCredentials;
        private System.Windows.Forms.Label errorLabel;
        private System.Windows.Forms.Panel appRequestPanel;
        private System.Windows.Forms.Label appRequestWhyTextLabel;
        private System.Windows.Forms.Label insertSmartCardLabel;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout: OK starts disabled and is the AcceptButton, so Enter does nothing until
        /// text is typed; Esc maps to Cancel; the PIN field masks input and holds at most 32
        /// characters.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.labelMainCaption = new System.Windows.Forms.Label();
            this.linkLabelTermsAndConditions = new System.Windows.Forms.LinkLabel();
            this.panel2 = new System.Windows.Forms.Panel();
            this.checkBoxCacheCredentials = new System.Windows.Forms.CheckBox();
            this.checkBoxTrainingMode = new System.Windows.Forms.CheckBox();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.errorLabel = new System.Windows.Forms.Label();
            this.appRequestPanel = new System.Windows.Forms.Panel();
            this.insertSmartCardLabel = new System.Windows.Forms.Label();
            this.appRequestWhyTextLabel = new System.Windows.Forms.Label();
            this.txtPin = new GARRADEX.PeldevioIdentityAgent.UI.WatermarkTextBox();
            this.panel2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.appRequestPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnOK
            // 
            this.btnOK.Enabled = false;
            this.btnOK.Location = new System.Drawing.Point(334, 10);
            this.btnOK.Margin = new System.Windows.Forms.Padding(2);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(100, 30);
            this.btnOK.TabIndex = 0;
            this.btnOK.Text = "OK";
            this.toolTip1.SetToolTip(this.btnOK, "Yes I accept and wish to proceed for the purpose of training.");
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.BtnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(451, 10);
            this.btnCancel.Margin = new System.Windows.Forms.Padding(2);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(100, 30);
            this.btnCancel.TabIndex = 1;
            this.btnCancel.Text = "Cancel";
            this.toolTip1.SetToolTip(this.btnCancel, "No I do not accept and wish to exit.");
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.BtnCancel_Click);
            // 
            // toolTip1
            // 
            this.toolTip1.IsBalloon = true;
            this.toolTip1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info;
            this.toolTip1.ToolTipTitle = "toolTipTitle";
            // 
            // labelMainCaption
            // 
            this.labelMainCaption.ForeColor = System.Drawing.SystemColors.HotTrack;
            this.labelMainCaption.Location = new System.Drawing.Point(89, 31);
            this.labelMainCaption.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.labelMainCaption.Name = "labelMainCaption";
            this.labelMainCaption.Size = new System.Drawing.Size(434, 55);
            this.labelMainCaption.TabIndex = 3;
            this.labelMainCaption.Text = "Title";
            // 
            // linkLabelTermsAndConditions
            // 
            this.linkLabelTermsAndConditions.LinkColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(102)))), ((int)(((byte)(204)))));
            this.linkLabelTermsAndConditions.Location = new System.Drawing.Point(94, 186);
            this.linkLabelTermsAndConditions.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.linkLabelTermsAndConditions.Name = "linkLabelTermsAndConditions";
            this.linkLabelTermsAndConditions.Size = new System.Drawing.Size(434, 51);
            this.linkLabelTermsAndConditions.TabIndex = 0;
            this.linkLabelTermsAndConditions.TabStop = true;
            this.linkLabelTermsAndConditions.Text = "T and C Link";
            this.linkLabelTermsAndConditions.VisitedLinkColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(102)))), ((int)(((byte)(204)))));
            this.linkLabelTermsAndConditions.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelTermsAndConditions_LinkClicked);
            // 
            // panel2
            // 
            this.panel2.BackColor = System.Drawing.SystemColors.Control;
            this.panel2.Controls.Add(this.btnOK);
            this.panel2.Controls.Add(this.btnCancel);
            this.panel2.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel2.Location = new System.Drawing.Point(0, 311);
            this.panel2.Margin = new System.Windows.Forms.Padding(2);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(564, 51);
            this.panel2.TabIndex = 0;
            // 
            // checkBoxCacheCredentials
            // 
            this.checkBoxCacheCredentials.AutoSize = true;
            this.checkBoxCacheCredentials.Location = new System.Drawing.Point(97, 155);
            this.checkBoxCacheCredentials.Name = "checkBoxCacheCredentials";
            this.checkBoxCacheCredentials.Size = new System.Drawing.Size(120, 17);
            this.checkBoxCacheCredentials.TabIndex = 10;
            this.checkBoxCacheCredentials.Text = "PersistenceOption";
            this.checkBoxCacheCredentials.UseVisualStyleBackColor = true;
            this.checkBoxCacheCredentials.Visible = false;
            this.checkBoxCacheCredentials.CheckedChanged += new System.EventHandler(this.checkBoxCacheCredentials_CheckedChanged);
            // 
            // checkBoxTrainingMode
            // 
            this.checkBoxTrainingMode.AutoSize = true;
            this.checkBoxTrainingMode.Location = new System.Drawing.Point(223, 155);
            this.checkBoxTrainingMode.Name = "checkBoxTrainingMode";
            this.checkBoxTrainingMode.Size = new System.Drawing.Size(98, 17);
            this.checkBoxTrainingMode.TabIndex = 2;
            this.checkBoxTrainingMode.Text = "TrainingMode";
            this.checkBoxTrainingMode.UseVisualStyleBackColor = true;
            this.checkBoxTrainingMode.Visible = false;
            // 
            // pictureBox1
            // 
            this.pictureBox1.Location = new System.Drawing.Point(16, 31);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(64, 64);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureBox1.TabIndex = 8;
            this.pictureBox1.TabStop = false;
            // 
            // errorLabel
            // 
            this.errorLabel.ForeColor = System.Drawing.Color.Red;
            this.errorLabel.Location = new System.Drawing.Point(94, 245);
            this.errorLabel.Name = "errorLabel";
            this.errorLabel.Size = new System.Drawing.Size(371, 45);
            this.errorLabel.TabIndex = 6;
            // 
            // appRequestPanel
            // 
            this.appRequestPanel.Controls.Add(this.insertSmartCardLabel);
            this.appRequestPanel.Controls.Add(this.appRequestWhyTextLabel);
            this.appRequestPanel.Location = new System.Drawing.Point(528, 70);
            this.appRequestPanel.Name = "appRequestPanel";
            this.appRequestPanel.Size = new System.Drawing.Size(466, 220);
            this.appRequestPanel.TabIndex = 11;
            // 
            // insertSmartCardLabel
            // 
            this.insertSmartCardLabel.AutoSize = true;
            this.insertSmartCardLabel.BackColor = System.Drawing.Color.Transparent;
            this.insertSmartCardLabel.ForeColor = System.Drawing.Color.Red;
            this.insertSmartCardLabel.Location = new System.Drawing.Point(5, 113);
            this.insertSmartCardLabel.Name = "insertSmartCardLabel";
            this.insertSmartCardLabel.Size = new System.Drawing.Size(114, 13);
            this.insertSmartCardLabel.TabIndex = 12;
            this.insertSmartCardLabel.Text = "insertSmartcardLabel";
            // 
            // appRequestWhyTextLabel
            // 
            this.appRequestWhyTextLabel.Location = new System.Drawing.Point(4, 35);
            this.appRequestWhyTextLabel.Name = "appRequestWhyTextLabel";
            this.appRequestWhyTextLabel.Size = new System.Drawing.Size(455, 78);
            this.appRequestWhyTextLabel.TabIndex = 2;
            this.appRequestWhyTextLabel.Text = "appRequestWhyTextLabel";
            // 
            // txtPin
            // 
            this.txtPin.Location = new System.Drawing.Point(97, 118);
            this.txtPin.Margin = new System.Windows.Forms.Padding(2);
            this.txtPin.MaxLength = 32;
            this.txtPin.Name = "txtPin";
            this.txtPin.ShowWatermarkWithFocus = true;
            this.txtPin.Size = new System.Drawing.Size(329, 22);
            this.txtPin.TabIndex = 1;
            this.txtPin.UseSystemPasswordChar = true;
            this.txtPin.WatermarkText = "Watermark";
            this.txtPin.TextChanged += new System.EventHandler(this.TxtPin_TextChanged);
            // 
            // PinForm
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Window;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(564, 362);
            this.Controls.Add(this.appRequestPanel);
            this.Controls.Add(this.checkBoxCacheCredentials);
            this.Controls.Add(this.errorLabel);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.checkBoxTrainingMode);
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.labelMainCaption);
            this.Controls.Add(this.linkLabelTermsAndConditions);
            this.Controls.Add(this.txtPin);
            this.Font = new System.Drawing.Font("Segoe UI", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Margin = new System.Windows.Forms.Padding(2);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "PinForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "pinForm";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.PinForm_FormClosing);
            this.Shown += new System.EventHandler(this.PinForm_Shown);
            this.panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.appRequestPanel.ResumeLayout(false);
            this.appRequestPanel.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        /// <summary>
        /// Explicit IForm members forward to the Form methods so callers can drive the form through
        /// the interface.
        /// </summary>
        bool IForm.IsHandleCreated
        {
            get { return this.IsHandleCreated; }
        }

        void IForm.Show()
        {
            this.Show();
        }

        void IForm.Hide()
        {
            this.Hide();
        }

        void IForm.Close()
        {
            this.Close();
        }

        DialogResult IForm.ShowDialog()
        {
            return this.ShowDialog();
        }

        /// <summary>
        /// Runs the delegate synchronously on the form's UI thread and returns its result.
        /// </summary>
        object IForm.Invoke(Delegate a)
        {
            return Invoke(a);
        }

        #endregion Windows Form Designer generated code

    }
}
