using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

// Runs ZeusUpgrader's Form1 as the program does, on its own STA thread (DISPLAY must name an X
// server), and answers its dialogs from a UI timer as a user would: a message box's text is kept
// and its MessageBoxButton clicked; a file dialog gets FileToChoose typed as its file name and
// Open clicked, or Cancel when FileToChoose is empty.
public sealed class Window : IDisposable
{
    public readonly List<string> Messages = new List<string>();
    public string MessageBoxButton = "OK";
    public string FileToChoose;
    private ZeusUpgrader.Form1 form;
    private readonly Thread thread;

    public Window()
    {
        // The uploader is found in the current folder only, so the program starts from its own.
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory);
        ManualResetEvent shown = new ManualResetEvent(false);
        thread = new Thread(() =>
        {
            form = new ZeusUpgrader.Form1();
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += (s, e) => Answer();
            form.Shown += (s, e) => { timer.Start(); shown.Set(); };
            Application.Run(form);
        });
        thread.SetApartmentState(ApartmentState.STA);
        thread.Start();
        Assert.True(shown.WaitOne(30000), "the window did not open");
    }

    private void Answer()
    {
        foreach (Form dialog in Application.OpenForms.Cast<Form>().Where(f => f != form).ToArray())
        {
            if (dialog.GetType().Name == "MessageBoxForm")
            {
                lock (Messages)
                    Messages.Add((string)dialog.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(dialog));
                Button(dialog, MessageBoxButton).PerformClick();
            }
            else if (dialog.Text == "Open" && FileToChoose == "")
                Button(dialog, "Cancel").PerformClick();
            else if (dialog.Text == "Open" && FileToChoose != null)
            {
                dialog.Controls.OfType<ComboBox>().First(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = FileToChoose;
                Button(dialog, "Open").PerformClick();
            }
        }
    }

    private static Button Button(Form dialog, string text)
    {
        return dialog.Controls.OfType<Button>().First(b => b.Text == text);
    }

    public T Read<T>(Func<ZeusUpgrader.Form1, T> read)
    {
        return (T)form.Invoke(read, form);
    }

    public Control this[string name]
    {
        get { return Read(f => f.Controls[name]); }
    }

    public void Set(Action<ZeusUpgrader.Form1> change)
    {
        form.Invoke(change, form);
    }

    // Clicks a button and waits until its handler has returned.
    public void Click(string button)
    {
        ManualResetEvent done = new ManualResetEvent(false);
        form.BeginInvoke((Action)(() => { ((Button)form.Controls[button]).PerformClick(); done.Set(); }));
        Assert.True(done.WaitOne(60000), button + " did not return");
    }

    public void Dispose()
    {
        if (thread.IsAlive)
            form.BeginInvoke((Action)(() => form.Close()));
        thread.Join(10000);
    }
}

// The module stand-in on a pseudo-terminal linked at a /dev/ttyUSB name, which Form1 lists.
public sealed class SerialModule : IDisposable
{
    public static readonly string Root = FindRoot();
    public readonly string Port;
    public readonly string RegisterFile = Path.GetTempFileName();
    private readonly Process socat;

    public SerialModule(string port, string registers, string options = "")
    {
        Port = port;
        File.Delete(port);
        File.WriteAllText(RegisterFile, registers);
        socat = Process.Start(new ProcessStartInfo("bash", "\"" + Path.Combine(Root, "stubs", "module.sh") + "\" " + port + " \"" + RegisterFile + "\" " + options) { UseShellExecute = false });
        for (int i = 0; i < 200 && !File.Exists(port); i++)
            Thread.Sleep(50);
    }

    // The project's root: the folder above the test's output folder that holds stubs/module.sh.
    private static string FindRoot()
    {
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "stubs", "module.sh")))
            root = Path.GetDirectoryName(root.TrimEnd('/'));
        return root;
    }

    public string ImageFile
    {
        get { return Path.ChangeExtension(RegisterFile, ".bin"); }
    }

    // The saved registers, "address=value" as the module writes them.
    public Dictionary<int, string> Saved()
    {
        return File.ReadAllLines(RegisterFile).Select(l => l.Split('=')).Where(kv => !kv[0].Contains(","))
            .ToDictionary(kv => int.Parse(kv[0]), kv => kv[1]);
    }

    public void Dispose()
    {
        socat.Kill();
        socat.WaitForExit();
        File.Delete(Port);
    }
}
