using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace GalvaRa.CustomControls
{
    [DefaultEvent("ValueChanged")]
    [DefaultProperty("Value")]
    public class NumericTextBox : TextBox
    {
        private double mdblPreviousValue;
        private double mdblCurrentValue;

        public NumericTextBox() : base()
        {
            mbCanBeNegative = false;
            meNumericType = enuNumericType.UInt32;
            msMinimumValue = string.Empty;
            msMaximumValue = string.Empty;
            mdblPreviousValue = 0d;
            mdblCurrentValue = 0d;
        }

        public enum enuNumericType
        {
            Int16 = 0,
            Int32 = 1,
            Float = 2,
            UInt32 = 3
        }

        private bool mbCanBeNegative;
        [Browsable(true)]
        [DefaultValue(false)]
        public bool CanBeNegative
        {
            get
            {
                return mbCanBeNegative;
            }
            set
            {
                mbCanBeNegative = value;
                MinimumValue = msMinimumValue;
                MaximumValue = msMaximumValue;
            }
        }

        private enuNumericType meNumericType;
        [Browsable(true)]
        [DefaultValue((int)enuNumericType.UInt32)]
        public enuNumericType NumericType
        {
            get
            {
                return meNumericType;
            }
            set
            {
                meNumericType = value;
            }
        }

        private string msMinimumValue;
        [Browsable(true)]
        public string MinimumValue
        {
            get
            {
                return msMinimumValue;
            }
            set
            {
                value = value.ToString().Trim();
                if (Microsoft.VisualBasic.Information.IsNumeric(value))
                {
                    if (mbCanBeNegative == false && double.Parse(value) < 0d)
                    {
                        msMinimumValue = "0";
                        if (msMaximumValue == "0")
                            msMaximumValue = "1";
                    }
                    else
                    {
                        // The new minimum is held to the type's range, not to the old minimum
                        msMinimumValue = string.Empty;
                        msMinimumValue = EnforceMinimumValue(Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(value));
                    }
                }
                else if (string.IsNullOrWhiteSpace(value))
                {
                    msMinimumValue = string.Empty;
                }
            }
        }

        private string msMaximumValue;

        [Browsable(true)]
        public string MaximumValue
        {
            get
            {
                return msMaximumValue;
            }
            set
            {
                value = value.ToString().Trim();
                if (Microsoft.VisualBasic.Information.IsNumeric(value))
                {
                    if (string.IsNullOrWhiteSpace(msMinimumValue) == false && Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(value) < Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(msMinimumValue))
                    {
                        msMaximumValue = msMinimumValue;
                    }
                    else
                    {
                        // The new maximum is held to the type's range, not to the old maximum
                        msMaximumValue = string.Empty;
                        msMaximumValue = EnforceMaximumValue(Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(value));
                    }
                }
                else if (string.IsNullOrWhiteSpace(value))
                {
                    msMaximumValue = string.Empty;
                }
            }
        }

        public event EventHandler<ValueChangedEventArgs> ValueChanged;

        protected override void OnTextChanged(EventArgs e)
        {
            double dblNewValue = 0.0;
            if (double.TryParse(Text, out dblNewValue))
            {
                dblNewValue = Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(EnforceMaximumValue(dblNewValue));
                dblNewValue = Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(EnforceMinimumValue(dblNewValue));
                if (dblNewValue != mdblCurrentValue)
                {
                    if (ValueChanged != null)
                    {
                        ValueChanged(this, new ValueChangedEventArgs(mdblCurrentValue, dblNewValue));
                    }

                    mdblPreviousValue = mdblCurrentValue;
                    mdblCurrentValue = dblNewValue;
                }
                if (dblNewValue != Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(Text))
                {
                    Text = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(dblNewValue);
                }
            }
            else
            {
                Text = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(mdblCurrentValue);
            }

            base.OnTextChanged(e);
        }

        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            if (char.IsDigit(e.KeyChar) == false && char.IsControl(e.KeyChar) == false)
            {
                if ((meNumericType == enuNumericType.Float && Convert.ToString(e.KeyChar) == "." && !Text.Contains(".")) ||
                    (mbCanBeNegative == true && Convert.ToString(e.KeyChar) == "-" && SelectionStart == 0 && !Text.Contains("-")))
                {
                    // An allowed decimal point or leading minus sign goes on to the base handler
                }
                else
                {
                    e.Handled = true;
                }
            }

            base.OnKeyPress(e);
        }
        protected override void WndProc(ref Message m)
        {
            // Capture when something is pasted into the textbox
            if (m.Msg == 0x302) // WM_PASTE
            {
                if (Clipboard.ContainsText())
                {
                    string sClipboardText = Clipboard.GetText().Trim();
                    foreach (char cCharacter in sClipboardText)
                    {
                        if (Convert.ToString(cCharacter) == "-")
                        {
                            if (mbCanBeNegative == false || sClipboardText.StartsWith("-") == false || sClipboardText.Length <= 1 || sClipboardText.Substring(1).Contains("-"))
                            {
                                return;
                            }
                        }
                        else if (meNumericType == enuNumericType.Float && Convert.ToString(cCharacter) == ".")
                        {
                            if (sClipboardText.Substring(sClipboardText.IndexOf(".") + 1).Contains("."))
                            {
                                return;
                            }
                        }
                        else if (char.IsDigit(cCharacter) == false)
                        {
                            return;
                        }
                    }
                }
            }

            base.WndProc(ref m);
        }

        private string EnforceMaximumValue(double dblValue)
        {
            string EnforceMaximumValueRet = default;
            double dblMaximumValue = 0.0;

            if (string.IsNullOrWhiteSpace(msMaximumValue) == false)
            {
                dblMaximumValue = Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(msMaximumValue);
            }
            else
            {
                switch (meNumericType)
                {
                    case enuNumericType.Float:
                        {
                            dblMaximumValue = float.MaxValue;
                            break;
                        }
                    case enuNumericType.Int16:
                        {
                            dblMaximumValue = short.MaxValue;
                            break;
                        }
                    case enuNumericType.Int32:
                        {
                            dblMaximumValue = int.MaxValue;
                            break;
                        }
                    case enuNumericType.UInt32:
                        {
                            dblMaximumValue = uint.MaxValue;
                            break;
                        }
                }
            }

            if (dblValue > dblMaximumValue)
            {
                EnforceMaximumValueRet = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(dblMaximumValue);
            }
            else
            {
                EnforceMaximumValueRet = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(dblValue);
            }

            return EnforceMaximumValueRet;
        }

        private string EnforceMinimumValue(double dblValue)
        {
            string EnforceMinimumValueRet = default;
            double dblMinimumValue = 0.0;

            if (string.IsNullOrWhiteSpace(msMinimumValue) == false)
            {
                dblMinimumValue = Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(msMinimumValue);
            }
            else
            {
                switch (meNumericType)
                {
                    case enuNumericType.Float:
                        {
                            dblMinimumValue = float.MinValue;
                            break;
                        }
                    case enuNumericType.Int16:
                        {
                            dblMinimumValue = short.MinValue;
                            break;
                        }
                    case enuNumericType.Int32:
                        {
                            dblMinimumValue = int.MinValue;
                            break;
                        }
                    case enuNumericType.UInt32:
                        {
                            dblMinimumValue = 0d;
                            break;
                        }
                }
            }

            if (dblValue < dblMinimumValue)
            {
                EnforceMinimumValueRet = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(dblMinimumValue);
            }
            else
            {
                EnforceMinimumValueRet = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(dblValue);
            }

            return EnforceMinimumValueRet;
        }
    }
}
