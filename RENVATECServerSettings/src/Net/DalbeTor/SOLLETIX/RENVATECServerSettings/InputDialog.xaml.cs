/*
 * A modal text prompt with validation. The caller sets Prompt, and optionally Text and Data,
 * subscribes to CheckInputWithSameNameEvent and shows the window. The OK and Cancel buttons set
 * DialogResult. Each text change raises PropertyChanged for IsOKEnabled, and its getter runs the
 * validation, so a binding on that property rechecks the input and updates the message label on
 * every keystroke. InputBoxValidatingArgs carries the text and Data to the handler and brings back
 * its message.
 */
using System;
using System.Windows;
using System.ComponentModel;
using System.Windows.Controls;

namespace Net.DalbeTor.SOLLETIX.RENVATECServerSettings
{
    /// <summary>
    /// InputDialog
    /// </summary>
    public partial class InputDialog : Window, INotifyPropertyChanged
    {
        #region constructor /destructors
        /// <summary>
        /// InputDialog
        /// </summary>
        public InputDialog()
        {
            InitializeComponent();
            // Puts keyboard focus in the input box so the user can type without clicking first.
            txtInput.Focus();
        }
        #endregion

        #region event handlers

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            // In WPF, setting DialogResult on a window shown with ShowDialog closes it and makes
            // ShowDialog return this value.
            this.DialogResult = false;
        }

        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
        }
        #endregion

        #region interface implements
        /// <summary>
        /// Prompt
        /// </summary>
        public string Prompt
        {
            get { return lblPrompt.Text; }
            set { lblPrompt.Text = value; }
        }

        /// <summary>
        /// Text
        /// </summary>
        public string Text
        {
            get { return txtInput.Text; }
            set { txtInput.Text = value; }
        }
        /// <summary>
        /// 自定義資料
        /// </summary>
        public object Data
        {
            get { return _data; }
            set { _data = value; }
        }

        /// <summary>
        /// The handler returns true to accept the text; when it returns false, the Message it set
        /// on the args is shown under the input.
        /// </summary>
        public delegate bool CheckInputWithSameName(object sender, InputBoxValidatingArgs e);
        public event CheckInputWithSameName CheckInputWithSameNameEvent;

        private void txtInput_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Tells bindings that IsOKEnabled may have changed; reading it again reruns the
            // validation in its getter.
            SendPropertyChanged("IsOKEnabled");
        }
        public bool IsOKEnabled
        {
            get
            {
                // The getter has side effects: it clears the message first so an earlier rejection
                // does not stay visible once the text is accepted.
                txtMessage.Text = string.Empty;
                if (string.IsNullOrEmpty(Text))
                    return false;

                // call to external function
                if (CheckInputWithSameNameEvent != null)
                {
                    InputBoxValidatingArgs d = new InputBoxValidatingArgs();
                    d.Text = Text;
                    d.Data = Data;
                    // With several subscribers, calling a multicast delegate returns only the last
                    // handler's result, so earlier handlers' verdicts are not used.
                    if (!CheckInputWithSameNameEvent(this, d))
                    {
                        txtMessage.Text = d.Message;
                        return false;
                    }
                }
                return true;

            }

        }
        public event PropertyChangedEventHandler PropertyChanged;

        private void SendPropertyChanged(String propertyName)
        {
            if (null != PropertyChanged)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Opaque caller value, passed unchanged into each validation call through
        /// InputBoxValidatingArgs.Data.
        /// </summary>
        private object _data;
        #endregion
    }

    /// <summary>
    /// 自定義參數類別
    /// </summary>
    public class InputBoxValidatingArgs : EventArgs
    {
        /// <summary>
        /// 自義資料
        /// </summary>
        public object Data;
        /// <summary>
        /// Text
        /// </summary>
        public string Text;
        /// <summary>
        /// Message
        /// </summary>
        public string Message;
        /// <summary>
        /// Cancel
        /// </summary>
        public bool Cancel;
    }
}
