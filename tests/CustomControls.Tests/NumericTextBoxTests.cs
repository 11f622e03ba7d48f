/*
 * Tests drive a NumericTextBox subclass through keystrokes, Text assignments, limit properties and
 * paste messages, then check what text or result the control leaves. The nested Box makes the
 * protected OnKeyPress and WndProc callable, so each test feeds input through the control's own
 * filtering. Paste is sent as a window message, which lets the control reject it before DefWndProc
 * performs the paste.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using GalvaRa.CustomControls;
using Xunit;

public class NumericTextBoxTests
{
    private class Box : NumericTextBox
    {
        /// <summary>
        /// Returns true when the control left Handled false, meaning the key was let through to the
        /// text.
        /// </summary>
        public bool Type(char cKey)
        {
            var e = new KeyPressEventArgs(cKey);
            OnKeyPress(e);
            return !e.Handled;
        }

        public void SendPaste()
        {
            // Reading Handle needs a window, and sending the message through WndProc runs the
            // control's filter before DefWndProc pastes.
            var m = Message.Create(Handle, 0x302, IntPtr.Zero, IntPtr.Zero);
            WndProc(ref m);
        }

        // Windows' edit control pastes in its default window procedure; Mono's TextBox does
        // nothing on WM_PASTE, so a message the control lets through is pasted here.
        protected override void DefWndProc(ref Message m)
        {
            if (m.Msg == 0x302) Paste();
            base.DefWndProc(ref m);
        }
    }

    [Fact]
    public void TypingLetsOnlyNumbersThrough()
    {
        var box = new Box();
        Assert.True(box.Type('7'));
        Assert.True(box.Type('\b'));
        Assert.False(box.Type('a'));
        Assert.False(box.Type('.'));
        Assert.False(box.Type('-'));

        // Switching to Float allows one decimal point; once the text "1.5" holds a dot, a second
        // one is refused.
        box.NumericType = NumericTextBox.enuNumericType.Float;
        Assert.True(box.Type('.'));
        box.Text = "1.5";
        Assert.False(box.Type('.'));

        box.CanBeNegative = true;
        // With CanBeNegative, '-' is accepted only at caret 0 and only while the text has no minus
        // yet.
        box.SelectionStart = 0;
        Assert.True(box.Type('-'));
        box.SelectionStart = 1;
        Assert.False(box.Type('-'));
        box.Text = "-1";
        box.SelectionStart = 0;
        Assert.False(box.Type('-'));
    }

    [Fact]
    public void TextIsClampedToTheLimits()
    {
        // Out-of-range text snaps to the nearest limit (500→100, 5→10), while non-numeric "abc"
        // leaves the previous "42".
        var box = new Box { MaximumValue = "100", MinimumValue = "10" };
        box.Text = "500";
        Assert.Equal("100", box.Text);
        box.Text = "5";
        Assert.Equal("10", box.Text);
        box.Text = "42";
        box.Text = "abc";
        Assert.Equal("42", box.Text);

        // With no limits set, the Int16 range bounds the text: 40000→32767 and -40000→-32768.
        box = new Box { NumericType = NumericTextBox.enuNumericType.Int16, CanBeNegative = true };
        box.Text = "40000";
        Assert.Equal("32767", box.Text);
        box.Text = "-40000";
        Assert.Equal("-32768", box.Text);
    }

    [Fact]
    public void ValueChangedCarriesPreviousAndNewValue()
    {
        var box = new Box();
        var seen = new List<string>();
        box.ValueChanged += (s, e) => seen.Add(e.PreviousValue + ">" + e.NewValue);
        box.Text = "5";
        box.Text = "5.0";
        box.Text = "7";
        // The first event reports 0 as the previous value, and assigning "5.0" adds no entry.
        Assert.Equal(new[] { "0>5", "5>7" }, seen);
    }

    [Fact]
    public void LimitSettersKeepTheirRules()
    {
        // A negative minimum reads back as "0" unless CanBeNegative is set.
        var box = new Box { NumericType = NumericTextBox.enuNumericType.Int32, MinimumValue = "-5" };
        Assert.Equal("0", box.MinimumValue);
        box = new Box { NumericType = NumericTextBox.enuNumericType.Int32, CanBeNegative = true, MinimumValue = "-5" };
        Assert.Equal("-5", box.MinimumValue);
        box = new Box { MinimumValue = "10" };
        // A maximum below the minimum reads back as 10, the minimum.
        box.MaximumValue = "3";
        Assert.Equal("10", box.MaximumValue);
        box.MaximumValue = "20";
        Assert.Equal("20", box.MaximumValue);
        box.MinimumValue = "5";
        Assert.Equal("5", box.MinimumValue);
        box.MaximumValue = " ";
        Assert.Equal("", box.MaximumValue);
    }

    [Fact]
    public void PasteTakesOnlyNumbers()
    {
        var box = new Box { NumericType = NumericTextBox.enuNumericType.Int32, CanBeNegative = true };
        box.Text = "5";
        box.SelectionStart = 1;
        // Text holding any non-digit is refused whole; "12" is inserted at caret 1, giving "512".
        Clipboard.SetText("12a");
        box.SendPaste();
        Assert.Equal("5", box.Text);
        Clipboard.SetText("12");
        box.SendPaste();
        Assert.Equal("512", box.Text);
        box.Text = "0";
        // With everything selected, "3-" is refused because its minus is not leading, while "-3"
        // replaces the "0".
        box.SelectAll();
        Clipboard.SetText("3-");
        box.SendPaste();
        Assert.Equal("0", box.Text);
        Clipboard.SetText("-3");
        box.SendPaste();
        Assert.Equal("-3", box.Text);

        box = new Box { NumericType = NumericTextBox.enuNumericType.Float };
        Clipboard.SetText("2.5");
        box.SendPaste();
        Assert.Equal("2.5", box.Text);
    }
}
