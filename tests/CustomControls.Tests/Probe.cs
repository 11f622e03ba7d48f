using System;
using System.Windows.Forms;
using GalvaRa.CustomControls;
using Xunit;

public class Probe
{
    class Box : NumericTextBox { public void Msg(int m) { var msg = Message.Create(Handle, m, IntPtr.Zero, IntPtr.Zero); WndProc(ref msg); }
 protected override void DefWndProc(ref Message m) { if (m.Msg == 0x302) Paste(); base.DefWndProc(ref m); } }
    [Fact]
    public void P()
    {
        var f = new Form();
        var b = new Box();
        f.Controls.Add(b);
        f.Show();
        string log = "init[" + b.Text + "]";
        b.Text = "5";
        Clipboard.SetText("12");
 b.Msg(0x302); log += " direct[" + b.Text + "]"; b.Text="5"; Clipboard.SetText("1a");b.Msg(0x302); log += " bad[" + b.Text + "]"; b.Text="5"; Clipboard.SetText("12");
        log += " cb[" + Clipboard.GetText() + "]";
        b.SelectionStart = b.Text.Length;
        b.Msg(0x302);
        Application.DoEvents();
        log += " paste[" + b.Text + "]";
        b.Paste();
        log += " paste2[" + b.Text + "]";
        System.IO.File.WriteAllText("/tmp/probe.txt", log);
    }
}
