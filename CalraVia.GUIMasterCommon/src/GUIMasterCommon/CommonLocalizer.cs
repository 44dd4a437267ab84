/*
 * Keeps one shared localizer that loads text resource managers for a language and resolves string
 * keys across five dictionaries with fallback. InitResourseManagers picks the language, falling
 * back to "en" when the common resources are missing, and loads the common, application and
 * optional catalogue managers before raising LanguageChangedOrInited. Device and GMC managers are
 * supplied separately, and GMC registration needs InitResourseManagers first because that call
 * creates the GMC map. A lookup asks the requested dictionary first. If the result is empty or
 * begins with "nostring", it tries the other dictionaries from the highest enum value down until
 * one yields text.
 */
using System;
using System.Collections.Generic;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Resources;
using System.IO;
using System.Reflection;

namespace CalraVia.GUIMasterCommon
{
  public class CommonLocalizer
  {
    /// <summary>
    /// Created by the first GetInstance call and returned by every later call.
    /// </summary>
    private static CommonLocalizer _instance;

    /// <summary>
    /// Each numeric value is also the dictionary's fallback priority, and higher values are tried
    /// first, so the order is GMComponent 5, Catalogue 4, CurrentDevice 3, GUIDirectorApp 2,
    /// GUIDirectorCommon 1.
    /// </summary>
    public enum Dictionaries
    {
      GUIDirectorCommon = 1,
      GUIDirectorApp = 2,
      CurrentDevice = 3,
      Catalogue = 4,
      GMComponent = 5
    }

    /// <summary>
    /// Event that will be thrown when the Localizer has finished changing the language
    /// </summary>
    public event LanguageChangedOrInitedEventHandler LanguageChangedOrInited;
    
    public TxtResourceManager GUIDirectorCommonResourceManager { get; private set; }

    public TxtResourceManager GUIDirectorAppResourceManager { get; private set; }

    public TxtResourceManager CatalogueResourceManager { get; private set; }

    public TxtResourceManager CurrentDeviceResourceManager { get; private set; }

    public Dictionary<string, TxtResourceManager> GMCResourceManagers { get; private set; }

    /// <summary>
    /// Holds one item per Dictionaries member, sorted by descending priority. Lookups copy this
    /// list and never change it.
    /// </summary>
    private readonly List<DictionaryItem> _dictionaryList = new List<DictionaryItem>();

    /// <summary>
    /// Used in place of the requested code when the common resource file for that code is not
    /// found.
    /// </summary>
    private readonly string _fallbackCode;

    /// <summary>
    /// The code that ended up in use after any fallback. It is handed to LanguageChangedOrInited.
    /// </summary>
    private string _currentCode;

    #region IInitializable Implementation ...

    private CommonLocalizer(string fallbackCode)
    {
      _fallbackCode = fallbackCode;

      _dictionaryList.Clear();

      Array arrayDictionaries = Enum.GetValues(typeof(Dictionaries));
      // The enum is int-backed, so each boxed value from GetValues unboxes to its int, which
      // becomes the item's priority.
      foreach (int priority in arrayDictionaries)
      {
        _dictionaryList.Add(new DictionaryItem(priority, (Dictionaries)Enum.ToObject(typeof(Dictionaries), priority)));
      }

      // Comparing y to x sorts in descending order, so the list ends up as 5, 4, 3, 2, 1.
      _dictionaryList.Sort(delegate(DictionaryItem x, DictionaryItem y) { return y.Priority.CompareTo(x.Priority); });
    }

    public static CommonLocalizer GetInstance()
    {
      return _instance ?? (_instance = new CommonLocalizer("en"));
    }

    /// <summary>
    /// Builds the instance the same way as the parameterless overload, with "en" as the fallback.
    /// </summary>
    public static CommonLocalizer GetInstance(LanguageCodes fallbackCode)
    {
      return _instance ?? (_instance = new CommonLocalizer("en"));
    }

    #endregion

    public bool InitResourseManagers(string code, bool throwException)
    {
      // Loads the catalogue dictionary too.
      return InitResourseManagers(code, throwException, true);
    }

    public bool InitResourseManagers(string code, bool throwException, bool includeCatalogueDictionary)
    {
      try
      {
        _currentCode = code;

        // Each init creates a new map, so GMC managers registered earlier are dropped and must be
        // registered again.
        GMCResourceManagers = new Dictionary<string, TxtResourceManager>();

        // Looks for the common strings file for the code next to the executing assembly. If it is
        // absent, the code switches to the fallback for every manager loaded below. For example, a
        // request for "xx" loads GuiDirector.Common.strings.en.
        if (!LanguageManager.ContainsResource("GuiDirector.Common.Resources", string.Format("GuiDirector.Common.strings.{0}.resources", code), Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)))
        {
          LogManager.Log(string.Format("WARNING: lang '{0}' not found! Setting fallback culture to {1}", code, _fallbackCode));
          _currentCode = _fallbackCode;
          code = _fallbackCode;
        }

        LogManager.Log("initializing GUIDirectorCommonResourceManager for language {0}...", code);
        GUIDirectorCommonResourceManager = LanguageManager.InitLanguage("GuiDirector.Common.Resources",
                                    string.Format("GuiDirector.Common.strings.{0}", code), code, Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
        LogManager.LogTiming("GUIDirectorCommonResourceManager initialized successfully.");

        LogManager.Log("initializing GUIDirectorAppResourceManager for language {0}...", code);
        GUIDirectorAppResourceManager = LanguageManager.InitLanguage("GuiDirector.Application.Resources",
                                    string.Format("GuiDirector.Application.strings.{0}", code), code, Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
        LogManager.LogTiming("GUIDirectorAppResourceManager initialized successfully.");

        // When this is false, CatalogueResourceManager keeps its earlier value, which is null on
        // the first init. Catalogue lookups then return empty and the search moves on.
        if (includeCatalogueDictionary)
        {
          LogManager.Log("initializing CatalogueResourceManager for language {0}...", code);
          CatalogueResourceManager = LanguageManager.InitLanguage("Catalogue.Resources",
                                      string.Format("Catalogue.strings.{0}", code), code, Path.Combine(AppFolderManager.CalberixGroupSharedFolder, @"Localization\SharedCatalogue"));
          LogManager.LogTiming("CatalogueResourceManager initialized successfully.");
        }

        if (LanguageChangedOrInited != null)
        {
          // The second argument tells listeners whether the common manager exists.
          LanguageChangedOrInited.Invoke(_currentCode, (GUIDirectorCommonResourceManager != null));
        }

        return true;
      }
      catch (Exception ex)
      {
        // Returns false without rethrowing. Managers assigned before the failure keep their new
        // values.
        if (throwException == false)
        {
          return false;
        }

        if (ex is BTException)
        {
          throw;
        }

        // Uses a fixed English message when any of the three managers is missing, for example
        // after an init without the catalogue. Otherwise the message text is looked up through
        // GetString, starting from Catalogue.
        if (GUIDirectorCommonResourceManager == null || GUIDirectorAppResourceManager == null || CatalogueResourceManager == null)
        {
          throw new BTException("Unable init Resource Manager");
        }

        throw new BTException(this.GetString("err.UnableInitResourceManager"));
      }
    }

    public void SetCurrentDeviceResourceManager(TxtResourceManager resourceManager)
    {
      CurrentDeviceResourceManager = resourceManager;
    }

    public void ResetCurrentDeviceResourceManager()
    {
      CurrentDeviceResourceManager = null;
    }

    public TxtResourceManager GetCurrentDeviceResourceManager()
    {
      return CurrentDeviceResourceManager;
    }

    /// <summary>
    /// Loads "{name}.Resources" with resource "{name}.strings.{code}" from the assembly folder. For
    /// example, name "Foo" and code "it" give Foo.strings.it. The manager is stored under gmcKey,
    /// replacing any earlier one.
    /// </summary>
    public void InitGMCResourceManager(String code, string gmcKey, string name)
    {
      TxtResourceManager resourceManager = LanguageManager.InitLanguage(string.Format("{0}.Resources", name),
                                  string.Format("{0}.strings.{1}", name, code), code, Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));

      if (GMCResourceManagers.ContainsKey(gmcKey))
      {
        GMCResourceManagers[gmcKey] = resourceManager;
        return;
      }

      GMCResourceManagers.Add(gmcKey, resourceManager);
    }

    /// <summary>
    /// The default lookup starts from the Catalogue dictionary.
    /// </summary>
    public string GetString(string key)
    {
      return this.GetString(key, Dictionaries.Catalogue, null);
    }

    public string GetGMCString(string key, string gmcKey)
    {
      return this.GetString(key, Dictionaries.GMComponent, gmcKey);
    }

    public string GetString(string key, Dictionaries dictionary)
    {
      return this.GetString(key, dictionary, null);
    }

    /// <summary>
    /// The args are applied to whatever text the lookup resolves, including empty or "nostring"
    /// text when no dictionary had the key.
    /// </summary>
    public string GetFormattedString(string key, params object[] args)
    {
      return string.Format(this.GetString(key), args);
    }

    public string GetGMCFormattedString(string key, string gmcKey, params object[] args)
    {
      return string.Format(this.GetGMCString(key, gmcKey), args);
    }

    public string GetFormattedString(string key, Dictionaries dictionary, params object[] args)
    {
      return string.Format(this.GetString(key, dictionary), args);
    }

    /// <summary>
    /// A result that is null, empty or starts with "nostring" in any letter case counts as missing.
    /// On a miss, a copy of the priority list without the requested dictionary continues the
    /// search. For example, GUIDirectorApp falls back to GMComponent, then Catalogue, then
    /// CurrentDevice, then GUIDirectorCommon.
    /// </summary>
    public string GetString(string key, Dictionaries dictionary, string gmcKey)
    {
      string result = GetStringImpl(key, dictionary, gmcKey);

      if (String.IsNullOrEmpty(result) || result.ToLower().StartsWith("nostring"))
      {
        List<DictionaryItem> newDictionaryList = new List<DictionaryItem>();
        newDictionaryList.AddRange(_dictionaryList);
        newDictionaryList.Remove(newDictionaryList.Find(i => i.Dictionary == dictionary));

        return GetString(key, newDictionaryList, gmcKey);
      }

      return result;
    }

    /// <summary>
    /// Works recursively. It queries the head of the list, removes it on a miss and recurses while
    /// items remain. Once the list is exhausted it returns the last result, which is empty or
    /// "nostring" text. It changes the list it is given, so callers pass a copy.
    /// </summary>
    private string GetString(string key, List<DictionaryItem> dictionaries, string gmcKey)
    {
      string result = GetStringImpl(key, dictionaries[0].Dictionary, gmcKey);

      if (String.IsNullOrEmpty(result) || result.ToLower().StartsWith("nostring"))
      {
        dictionaries.RemoveAt(0);

        if (dictionaries.Count > 0)
        {
          return GetString(key, dictionaries, gmcKey);
        }
      }

      return result;
    }

    private string GetStringImpl(string key, Dictionaries priority, string gmcKey)
    {
      switch (priority)
      {
        case Dictionaries.GMComponent:
          // Calls without a gmcKey always get empty here, so the search moves on to the next
          // dictionary.
          return (String.IsNullOrEmpty(gmcKey) || !GMCResourceManagers.ContainsKey(gmcKey))
                   ? String.Empty
                   : GMCResourceManagers[gmcKey].GetString(key, new string[0]);
        case Dictionaries.GUIDirectorApp:
          return GUIDirectorAppResourceManager == null ? String.Empty : GUIDirectorAppResourceManager.GetString(key, new string[0]);
        case Dictionaries.GUIDirectorCommon:
          return GUIDirectorCommonResourceManager == null ? String.Empty : GUIDirectorCommonResourceManager.GetString(key, new string[0]);
        case Dictionaries.Catalogue:
          // Catalogue keys are encoded by FormatCatalogueStrings before the lookup.
          return CatalogueResourceManager == null ? String.Empty : CatalogueResourceManager.GetString(FormatCatalogueStrings(key), new string[0]);
        case Dictionaries.CurrentDevice:
          return CurrentDeviceResourceManager == null ? String.Empty : CurrentDeviceResourceManager.GetString(key, new string[0]);
        default:
          return String.Empty;
      }
    }

    /// <summary>
    /// Replaces characters with their decimal character codes, in this order. For example, "a = b"
    /// first becomes "a 61 b" and then "a326132b". Newlines and carriage returns turn into spaces
    /// after spaces have already been replaced, so those spaces stay in the key.
    /// </summary>
    private string FormatCatalogueStrings(string key)
    {
      // remove unsupported char and fix on strings resources
      return key.Replace("=", "61").Replace(" ", "32").Replace("\n", " ").Replace("\r", " ").Replace("\r\n", " ").Replace("&", "38").Replace("\\", "92")
        .Replace("<", "60").Replace(">", "62");
    }

  }

  internal class DictionaryItem
  {
    /// <summary>
    /// The priority equals the enum's numeric value, as the constructor supplies it.
    /// </summary>
    public DictionaryItem(int priority, CommonLocalizer.Dictionaries dictionary)
    {
      this.Priority = priority;
      this.Dictionary = dictionary;
    }

    public int Priority { get; private set; }

    public CommonLocalizer.Dictionaries Dictionary { get; private set; }
  }
}
