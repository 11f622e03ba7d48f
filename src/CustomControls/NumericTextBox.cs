/*
 * Keeps a single number in a Windows Forms text box between a lower and upper bound. Typed keys
 * and pasted text are filtered first, letting through digits, one decimal point for Float and a
 * leading minus when negatives are allowed. OnTextChanged then parses the text, clamps it through
 * EnforceMaximumValue and EnforceMinimumValue, raises ValueChanged when the clamped number differs
 * from the stored one, and writes the clamped number back. Bounds are kept as strings, and a blank
 * bound falls back to the range of the chosen NumericType.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace GalvaRa.CustomControls
{
    [DefaultEvent("ValueChanged")]
    [DefaultProperty("Value")]
    public class NumericTextBox : TextBox
    {
        private double mdblPreviousValue;
        /// <summary>
        /// Last accepted, already clamped number; OnTextChanged compares new values against it,
        /// writes it back when the text doesn't parse, and reports it as the previous value in
        /// ValueChanged.
        /// </summary>
        private double mdblCurrentValue;

        /// <summary>
        /// With these defaults the box is unsigned and has no bounds set, so its limits come from
        /// UInt32: 0 up to uint.MaxValue.
        /// </summary>
        public NumericTextBox()
        {
            mbCanBeNegative = false;
            meNumericType = enuNumericType.UInt32;
            msMinimumValue = string.Empty;
            msMaximumValue = string.Empty;
            mdblPreviousValue = 0d;
            mdblCurrentValue = 0d;
        }

        /// <summary>
        /// Picks the fallback range used when a bound is blank, and whether a decimal point may be
        /// typed or pasted (Float only).
        /// </summary>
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
                // Reassigning the stored bounds reruns their setters under the new rule: with min
                // "-5" and max "0", setting false turns them into "0" and "1". Setting true again
                // does not bring back "-5".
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
                value = value.Trim();
                // Text that is neither numeric nor blank matches no branch, so the old minimum
                // stays.
                if (Information.IsNumeric(value))
                {
                    // A negative minimum becomes "0" when negatives are off, and a maximum of
                    // exactly "0" moves to "1" to stay above it.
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
                        // With the minimum blanked, the type's floor applies: for Int16, "-40000"
                        // is stored as "-32768".
                        msMinimumValue = EnforceMinimumValue(Conversions.ToDouble(value));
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
                value = value.Trim();
                if (Information.IsNumeric(value))
                {
                    // A maximum below the current minimum is raised to equal it: with min "10",
                    // setting "5" stores "10".
                    if (string.IsNullOrWhiteSpace(msMinimumValue) == false && Conversions.ToDouble(value) < Conversions.ToDouble(msMinimumValue))
                    {
                        msMaximumValue = msMinimumValue;
                    }
                    else
                    {
                        // The new maximum is held to the type's range, not to the old maximum
                        msMaximumValue = string.Empty;
                        // For Int16, "50000" is stored as "32767".
                        msMaximumValue = EnforceMaximumValue(Conversions.ToDouble(value));
                    }
                }
                else if (string.IsNullOrWhiteSpace(value))
                {
                    msMaximumValue = string.Empty;
                }
            }
        }

        /// <summary>
        /// Raised from OnTextChanged when the clamped number differs from the stored one, before
        /// the stored value is updated.
        /// </summary>
        public event EventHandler<ValueChangedEventArgs> ValueChanged;

        protected override void OnTextChanged(EventArgs e)
        {
            double dblNewValue = 0.0;
            if (double.TryParse(Text, out dblNewValue))
            {
                // Maximum is applied first and minimum second, so if a stored minimum exceeds the
                // stored maximum, the minimum wins.
                dblNewValue = Conversions.ToDouble(EnforceMaximumValue(dblNewValue));
                dblNewValue = Conversions.ToDouble(EnforceMinimumValue(dblNewValue));
                if (dblNewValue != mdblCurrentValue)
                {
                    if (ValueChanged != null)
                    {
                        ValueChanged(this, new ValueChangedEventArgs(mdblCurrentValue, dblNewValue));
                    }

                    mdblPreviousValue = mdblCurrentValue;
                    mdblCurrentValue = dblNewValue;
                }
                // When clamping changed the number, the text is rewritten; the assignment
                // re-enters this method, which then finds the same value, raises nothing and
                // stops. For UInt32 with no bounds, "-3" clamps to 0 and the box shows "0".
                if (dblNewValue != Conversions.ToDouble(Text))
                {
                    Text = Conversions.ToString(dblNewValue);
                }
            }
            else
            {
                // Unparsable text, including an emptied box, is replaced by the last accepted
                // number; this assignment also re-enters the method.
                Text = Conversions.ToString(mdblCurrentValue);
            }

            base.OnTextChanged(e);
        }

        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            // Digits and control characters such as Backspace and Ctrl shortcuts pass unchecked.
            if (char.IsDigit(e.KeyChar) == false && char.IsControl(e.KeyChar) == false)
            {
                // A '.' passes only for Float and only if the text has none yet; a '-' only when
                // negatives are allowed, the caret is at the start and the text has no '-' yet.
                if ((meNumericType == enuNumericType.Float && e.KeyChar == '.' && !Text.Contains(".")) ||
                    (mbCanBeNegative == true && e.KeyChar == '-' && SelectionStart == 0 && !Text.Contains("-")))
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
                    // Each return below skips base.WndProc, so a failing paste is dropped whole
                    // rather than partly inserted.
                    foreach (char cCharacter in sClipboardText)
                    {
                        if (cCharacter == '-')
                        {
                            // A minus is accepted only once, as the first character, with
                            // something after it: "-12" pastes, while "-", "1-2" and "--1" are
                            // dropped.
                            if (mbCanBeNegative == false || sClipboardText.StartsWith("-") == false || sClipboardText.Length <= 1 || sClipboardText.Substring(1).Contains("-"))
                            {
                                return;
                            }
                        }
                        else if (meNumericType == enuNumericType.Float && cCharacter == '.')
                        {
                            // A second '.' after the first drops the paste; for other types '.'
                            // falls to the digit check below and is rejected.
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

            // Other messages, pastes that pass the scan and non-text clipboard content reach the
            // base handler.
            base.WndProc(ref m);
        }

        /// <summary>
        /// Returns the smaller of the value and the limit as a string that callers convert back; a
        /// stored maximum takes precedence over the type's ceiling.
        /// </summary>
        private string EnforceMaximumValue(double dblValue)
        {
            double dblMaximumValue = 0.0;

            if (string.IsNullOrWhiteSpace(msMaximumValue) == false)
            {
                dblMaximumValue = Conversions.ToDouble(msMaximumValue);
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
                return Conversions.ToString(dblMaximumValue);
            }
            else
            {
                return Conversions.ToString(dblValue);
            }
        }

        /// <summary>
        /// Mirrors EnforceMaximumValue, returning the larger of the value and either the stored
        /// minimum or the type's floor.
        /// </summary>
        private string EnforceMinimumValue(double dblValue)
        {
            double dblMinimumValue = 0.0;

            if (string.IsNullOrWhiteSpace(msMinimumValue) == false)
            {
                dblMinimumValue = Conversions.ToDouble(msMinimumValue);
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
                            // With no minimum set, a negative entry becomes 0 for UInt32 whatever
                            // CanBeNegative says.
                            dblMinimumValue = 0d;
                            break;
                        }
                }
            }

            if (dblValue < dblMinimumValue)
            {
                return Conversions.ToString(dblMinimumValue);
            }
            else
            {
                return Conversions.ToString(dblValue);
            }
        }
    }
}
