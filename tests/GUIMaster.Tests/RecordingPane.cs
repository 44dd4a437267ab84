/*
 * A pane that records, in static lists shared by every instance, the arguments of whichever
 * constructor the manager picks and each incoming call as text; the tests clear these lists before
 * each run.
 */
using System.Collections.Generic;
using System.Windows.Controls;
using CalraVia.GUIMasterComponent;

namespace GUIMaster.Tests
{
    /// <summary>A pane that the main window loads by reflection from the pane configuration: records its constructor arguments and the calls it gets.</summary>
    public class RecordingPane : GUIMasterComponent
    {
        public static readonly List<object[]> Created = new List<object[]>();
        public static readonly List<string> Calls = new List<string>();

        /// <summary>
        /// The three-argument constructor serves plantManager's argument list and the
        /// seven-argument one deviceSelector's, each recorded in the order received.
        /// </summary>
        public RecordingPane(object language, object themeParser, object imageFolder)
        {
            Created.Add(new[] { language, themeParser, imageFolder });
        }

        public RecordingPane(object language, object themeParser, object cardSize, object basePath, object configurationFile, object imageFolder, object mostUsedFile)
        {
            Created.Add(new[] { language, themeParser, cardSize, basePath, configurationFile, imageFolder, mostUsedFile });
        }

        public override IncomingCallResult IncomingCallHandler(string methodKey, Dictionary<string, object> parameters, out object returnValue)
        {
            returnValue = null;
            // A call to SelectAll on plantManager with select=false becomes
            // "plantManager:SelectAll:select=False"; null parameters yield just key and method.
            var call = GMCKey + ":" + methodKey;
            foreach (var parameter in parameters ?? new Dictionary<string, object>())
                call += ":" + parameter.Key + "=" + parameter.Value;
            Calls.Add(call);
            // Every call reports OK and returns null, whatever the method key.
            return IncomingCallResult.OK;
        }

        public override UserControl GetWpfControlGUI() { return null; }

        public override object GetWFormsControlGUI() { return null; }
    }
}
