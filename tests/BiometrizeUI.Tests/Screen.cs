using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Windows.Forms;
using BiometrizeUI;

// Test helper: the enrolment screen as it stands once its constructor has passed the licence
// check (which this machine cannot pass: there is no licence for it). The form is made without its
// own constructor, then built as that constructor does after the check; and the message boxes the
// screen shows are read and closed.
public static class Screen
{
    private const BindingFlags Any = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public;

    public static Form1 BehindTheLicence(string configFile)
    {
        var form = (Form1)FormatterServices.GetUninitializedObject(typeof(Form1));
        typeof(Form).GetConstructor(Type.EmptyTypes).Invoke(form, null);
        Set(form, "configTxt", configFile);
        Set(form, "camCapture", new Calrilix.FaceReader.CalrilixCamCapture());
        Set(form, "signPad", new Calrilix.Signpad.Signpad(Environment.CurrentDirectory));
        Set(form, "handler", NewHandler());
        Call(form, "InitializeComponent");
        Call(form, "getDllHash", "CaltaRen.dll");
        Call(form, "getComPorts");
        Call(form, "FillCapture");
        form.GetType().GetProperty("arrayTemplate", Any).SetValue(form, new string[2]);
        File.WriteAllLines(configFile, new[] { "Camera: 0,0;", "SignPad: 0;", "Barcode: COM1;" });
        return form;
    }

    // The screen's handler of the service (an internal class of the screen's library).
    public static object NewHandler() => Activator.CreateInstance(typeof(Form1).Assembly.GetType("BiometrizeUI.BiometrizeHandler"), true);
    public static object Handler(string method, params object[] arguments) => Call(NewHandler(), method, arguments);

    public static void Set(object target, string field, object value) => target.GetType().GetField(field, Any).SetValue(target, value);
    public static T Get<T>(object target, string field) => (T)target.GetType().GetField(field, Any).GetValue(target);
    public static object Call(object target, string method, params object[] arguments) => target.GetType().GetMethod(method, Any).Invoke(target, arguments);
    public static void Click(Form1 form, string handler) => Call(form, handler, form, EventArgs.Empty);

    // Runs the action; every message box it shows is read and closed.
    public static List<string> Dialogs(Action action)
    {
        var texts = new List<string>();
        var closer = new Timer { Interval = 200 };
        closer.Tick += (s, e) =>
        {
            foreach (Form open in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
            {
                texts.Add((string)open.GetType().GetField("msgbox_text", Any)?.GetValue(open));
                open.Close();
            }
        };
        closer.Start();
        try { action(); } finally { closer.Stop(); }
        return texts;
    }
}
