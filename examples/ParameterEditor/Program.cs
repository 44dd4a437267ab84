// Example: the navigation tree (part 014) beside the parameter editor (part 013), created and
// linked as the SDC step container does it (SDC itself is WPF and does not run under Mono), with the
// program's theme and the project validated by the SVM (part 032) after each change, as the program does.
// Run: MONO_IOMAP=all mono bin/Debug/net48/ParameterEditor.exe
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using CalraVia.BTTree.Manager;
using CalraVia.Core.Logging;
using CalraVia.Core.Misc;
using CalraVia.GalviVex;
using CalraVia.GUI.Template.v2;
using CalraVia.SdcComponent;
using CalraVia.SdcComponent.Interfaces;
using CalraVia.SVM;

static class Program
{
    [STAThread]
    static void Main()
    {
        string folder = AppDomain.CurrentDomain.BaseDirectory;
        var theme = BTThemeParser.CreateInstance("example", folder, "theme.zip", folder, folder, 0, LogComponentLevels.None);
        var tree = new BTTreeManager("example", Item("<BTTree id='1' xmlfilename='tree.xml' linkedTo='2'/>"), "en", folder, folder, false, theme, new Logger(), null) { Id = 1 };
        var editor = new GalviVexManager("example", Item("<GalviVex id='2' xmlfilename='params.xml' linkedTo='1'/>"), "en", folder, folder, false, theme, new Logger(), null) { Id = 2 };
        var rids = new IDGenerator();
        var svm = new SVM(folder, "rules.xml", "en", null);
        var project = new XmlDocument();
        project.Load(Path.Combine(folder, "project.xml"));
        foreach (XmlAttribute id in project.SelectNodes("//item/@id"))
            rids.SetUsedId(id.Value);

        // The routing of the step's events: what one component raises, the other handles.
        tree.SdcEvent += (type, publisher, parameters) => type == "NodeClicked" ? editor.ManageEvent(type, parameters) : null;
        editor.SdcEvent += (type, publisher, parameters) =>
        {
            if (type == "RidRequired")
                return rids.GetNextId();
            if (type == "ProjectModified")
            {
                // as SDC redraws the tree around the project that the host sets again after each change; the host then validates
                tree.ManageEvent("DisableGraphicUpd", null);
                tree.ManageEvent("EnableGraphicUpd", null);
                editor.Redraw(); // as the host does after each change of the project
                svm.Validate((XmlDocument)project.Clone());
            }
            if (type == "ErrorCollected")
                Console.Error.WriteLine(parameters["exception"]);
            return tree.ManageEvent(type, parameters);
        };

        tree.Init();
        editor.Init();
        var form = new Form { Text = "Parameter editor", Width = 900, Height = 600 };
        var split = new SplitContainer { Dock = DockStyle.Fill };
        split.Panel1.Controls.Add(tree.TheControl);
        split.Panel2.Controls.Add(editor.TheControl);
        tree.TheControl.Dock = editor.TheControl.Dock = DockStyle.Fill;
        form.Controls.Add(split);

        editor.SetProjectXml(project, SetProjectXmlAction.FirstUpdate);
        tree.SetData(editor.GetData());
        tree.Draw();
        editor.Draw();
        form.Shown += (s, e) => { split.SplitterDistance = 250; tree.AfterAllComponentsDrawn(); svm.Validate((XmlDocument)project.Clone()); };
        // The result comes on the engine's thread; SDC hands it to the components of the shown step.
        svm.ValidationResultReady += group => form.BeginInvoke((Action)(() =>
        {
            tree.ValidationPerformed(group, true);
            editor.ValidationPerformed(group, true);
        }));
        form.FormClosed += (s, e) => project.Save(Path.Combine(folder, "project.saved.xml"));
        Application.Run(form);
    }

    static SDCComponentConfiguration Item(string xml)
    {
        var doc = new XmlDocument();
        doc.LoadXml(xml);
        return new SDCComponentConfiguration(doc.DocumentElement);
    }
}
