/*
 * Checks which image path ImageComponent.Update puts in its model for the conditions met by its
 * values, without running its constructor. An uninitialized instance gets its model, values,
 * conditions and image folder through reflection. Update is then fed parameter tables, and the
 * test reads the model's Value after each call.
 */
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using CalraVia.Core.ParametersManagement;
using CalraVia.GUI.ValuesMonitor.Common;
using Xunit;

namespace CalraVia.GUI.ImageComponent.Tests
{
    using CalraVia.GUI.ValuesMonitor.ImageComponent.GUI;
    using ImageComponent = CalraVia.GUI.ValuesMonitor.ImageComponent.GUI.ImageComponent;

    public class ImageComponentTests
    {
        /// <summary>
        /// Sets a private instance field of ImageComponent by name. GetField returns null for a
        /// field name it cannot find, and the call then throws NullReferenceException.
        /// </summary>
        static void Set(object component, string field, object value)
        {
            typeof(ImageComponent).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(component, value);
        }

        /// <summary>
        /// Reads the arguments as id and value pairs in order, so When("x.png", "1", "1", "2", "A")
        /// asks that value 1 be "1" and value 2 be "A". An odd count throws
        /// IndexOutOfRangeException on the last id.
        /// </summary>
        static Condition When(string reference, params string[] idsAndValues)
        {
            var condition = new Condition { Reference = reference };
            // Steps two at a time, so each pass takes one id and the value after it.
            for (int i = 0; i < idsAndValues.Length; i += 2)
                condition.GetCondition.Add(idsAndValues[i], idsAndValues[i + 1]);
            return condition;
        }

        [Fact]
        public void Update_ShowsTheImageOfTheConditionThatTheLiveValuesMeet()
        {
            // What the constructor reads from <COMPONENT><CONDITIONS>…</CONDITIONS><VALUES>…</VALUES></COMPONENT>
            // (the constructor itself builds WPF elements, which do not run under Mono): value 1 comes from
            // parameter P1, value 2 is fixed at "A".
            var component = (ImageComponent)FormatterServices.GetUninitializedObject(typeof(ImageComponent));
            var model = new ICModel();
            model.IdNeeded.Add("1", "P1");
            typeof(ImageComponent).GetProperty("Model").SetValue(component, model);
            Set(component, "_values", new Dictionary<string, string> { { "1", "" }, { "2", "A" } });
            Set(component, "_conditions", new List<Condition> { When("on.png", "1", "1", "2", "A"), When("off.png", "1", "0", "2", "A"), When("b.png", "2", "B") });
            Set(component, "_imgbasepath", "img");

            // The condition asks for "1" while Value is "On", so the expected on.png means that
            // the match is made on OriginalValue here.
            component.Update(new Hashtable { { "P1", new Parameter { Id = "P1", Value = "On", OriginalValue = 1 } } });
            Assert.Equal(Path.Combine("img", "on.png"), model.Value);

            // With no OriginalValue given, Value 0 matches the "0" of off.png, and value 2 still
            // meets "A".
            component.Update(new Hashtable { { "P1", new Parameter { Id = "P1", Value = 0 } } });
            Assert.Equal(Path.Combine("img", "off.png"), model.Value);

            // on a later update that meets several conditions, the first of them wins
            Set(component, "_conditions", new List<Condition> { When("any.png", "2", "A"), When("on.png", "1", "1") });
            component.Update(new Hashtable { { "P1", new Parameter { Id = "P1", Value = 1 } } });
            Assert.Equal(Path.Combine("img", "any.png"), model.Value);
        }
    }
}
