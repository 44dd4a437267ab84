/*
 * Validates project XML documents against rule sets parsed from XML and reports the results
 * through events. The SVM class runs in one of two modes, chosen by its constructor. Mono-project
 * mode keeps one rule set under a default device identifier and checks a single document.
 * Multi-project mode keeps rules per device type, plant rules and cross-project rules. Each
 * Validate call checks the mode, runs the work on a new thread, merges results into a shared
 * ProjectValidityGroup and raises the item, group and completion events in that order. Worker
 * failures go to ErrorCollected, and earlier failures go through CollectException, which throws
 * when nobody is subscribed.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Xml;
using CalraVia.Core;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Resources;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUIMasterCommon;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Model;
using CalraVia.SVM.Model.RulesImplementation;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM
{
    /// <summary>
    /// Defines the operational mode of SVM
    /// </summary>
    internal enum SVMMode
    {
        /// <summary>
        /// Unknown is the default value, and both constructors replace it through InitSvmCommon
        /// before any Validate call can run.
        /// </summary>
        Unknown = 0,
        /// <summary>
        /// The basePath constructor sets this mode, and only the Validate overloads that take a
        /// single project xml accept it.
        /// </summary>
        MonoProject = 1,
        /// <summary>
        /// The constructor taking plant, multiproject and per-device rules sets this mode, and the
        /// ValidationItem overloads of Validate require it.
        /// </summary>
        MultiProject = 2
    }

    /// <summary>
    /// Describes the reason why the server is requesting to perform a validation.
    /// </summary>
    /// <remarks>
    /// This enum is flag-based in order to allow the client code to specify multiple sequential reasons.
    /// </remarks>
    [Flags]
    public enum ValidationReason
    {
        /// <summary>
        /// A general validation is requested.
        /// This is the default value.
        /// </summary>
        Undefined = 0x00,
        /// <summary>
        /// This reason informs the server that one (and only one) project has been modified.
        /// Therefore the server will validate:
        /// - the project modified
        /// - the multiproject rules
        /// </summary>
        ProjectModified = 0x01,
        /// <summary>
        /// This reason informs the server that the plant has been modified.
        /// Therefore the server will validate:
        /// - the plant
        /// </summary>
        PlantModified = 0x02,
        /// <summary>
        /// This reason informs the server that one or more projects have been deleted.
        /// Therefore the server will:
        /// - remove all the validation items associated with the project(s) deleted
        /// - validate the plant and the multiproject rules
        /// </summary>
        ProjectDeleted = 0x04,
        /// <summary>
        /// This reason informs the server that a new project has been added.
        /// Therefore the server will validate:
        /// - the project(s) added
        /// - the plant and the multiproject rules
        /// </summary>
        ProjectAdded = 0x08,
        // The names that the GUIDirector uses for the same reasons
        None = Undefined,
        /// <summary>
        /// An alias shares the numeric value of the reason it names, so CheckValidationReason
        /// treats PrjUpdate and ProjectImported exactly like ProjectModified.
        /// </summary>
        PrjUpdate = ProjectModified,
        ProjectImported = ProjectModified,
        /// <summary>
        /// DeviceChanged, DeviceRemoved and AllOrNewDevices take the plant, deletion and addition
        /// paths respectively.
        /// </summary>
        DeviceChanged = PlantModified,
        DeviceRemoved = ProjectDeleted,
        AllOrNewDevices = ProjectAdded
    }

    /// <summary>
    /// Defines the cardinality of projects to be validated.
    /// </summary>
    internal enum ProjectValidationCardinality
    {
        /// <summary>
        /// Nothing checks no single project, but the items are still collected so the multiproject
        /// rules can see every document.
        /// </summary>
        Nothing = 0,
        OneProject = 1,
        /// <summary>
        /// AllProjects checks every ValidationItem passed in, and is used for Undefined and for
        /// combined reasons.
        /// </summary>
        AllProjects = 2,
        /// <summary>
        /// SelectedProjects checks only the items whose Guid is in the list built by
        /// CheckValidationReason.
        /// </summary>
        SelectedProjects = 3
    }

    /// <summary>
    /// This is the signature of ValidationPerformed, which is raised last with no arguments, after
    /// the group has been reported.
    /// </summary>
    public delegate void ValidationResultReadyEventHandler();

    /// <summary>
    /// This is the signature of ValidatyItemReady, which receives one ProjectValidity at a time: a
    /// project, a plant part or a multiproject part.
    /// </summary>
    public delegate void ValidatyItemReadyEventHandler(ProjectValidity projectValidity);

    /// <summary>
    /// This is the signature of ResetValidityItemNeeded, which the shown code raises with
    /// PlantOwnerId or MultiProjectOwnerId just before new results for that owner are built.
    /// </summary>
    public delegate void ResetValidityItemNeededEventHandler(object sender, int ownerId);

    /// <summary>
    /// This is the signature of ValidationResultReady, which receives the whole accumulated
    /// ProjectValidityGroup rather than a single item.
    /// </summary>
    public delegate void ValidationCompletedEventHandler(ProjectValidityGroup validityStatus);

    /// <summary>
    /// SVM wraps the validation rules engine and provides all the classes for checking single and multiproject validation according to set of rules defined in xml.
    /// The SVM implements the xml checker. It uses a rule framework to parse a xml and define what rules to implements.
    /// Structure of Rules handling is in Model/Rules , it contains all the classes that represent validation rules types.
    /// </summary>
    public class SVM : IGUIMasterModule
    {
        #region  Fields & Events
        /// <summary>
        /// Mono mode holds this lock for a whole validation inside the worker, while multi mode
        /// holds it only while creating and starting the worker thread.
        /// </summary>
        readonly object _lockObject = new object();
        /// <summary>
        /// Serializes the multi-project work on worker threads, so the removal, project, plant and
        /// multiproject steps of one call are not interleaved with those of another call.
        /// </summary>
        readonly object _validationLock = new object();

        private string _langCode;
        private SVMMode _svmMode;
        /// <summary>
        /// Maps a device type to its parsed rules, comparing keys with
        /// DeviceTypeIdentifier.EqualityComparer. Mono mode stores one entry under a default
        /// DeviceTypeIdentifier, and Dispose sets the field to null.
        /// </summary>
        private Dictionary<DeviceTypeIdentifier, Rules> _rulesDictionary;
        /// <summary>
        /// Holds the rules applied to the plant xml and may be null; PlantValidation then produces
        /// an empty result.
        /// </summary>
        private readonly Rules _plantRules;
        /// <summary>
        /// Holds only the parsed multiproject rules that implement IMultiProjectRule, and is null
        /// when the multiproject xml parses to null.
        /// </summary>
        private readonly List<IMultiProjectRule> _multiProjectRules;
        /// <summary>
        /// Holds results accumulated across calls: UpdateProjectValidity merges every new validity
        /// into it, and owners or guids are removed from it before revalidation.
        /// </summary>
        private ProjectValidityGroup _validityStatus;

        /// <summary>
        /// Hashtable of leaves description
        /// </summary>
        public Hashtable HtLeafDescription;

        /// <summary>
        /// Backs ErrorCollected; raising code reads it directly, so it is null while nobody is
        /// subscribed.
        /// </summary>
        private ErrorCollectedEventHandler errorCollectedEvent = null;

        /// <summary>
        /// Event raised when an exception is thrown by the validator, so the module client can handle the exception and log it.
        /// </summary>
        public event ErrorCollectedEventHandler ErrorCollected
        {
            // Adds a handler without a lock: it reads the current delegate, builds the combined
            // one and stores it only if the field still holds what was read, otherwise it retries
            // with the newer value, so concurrent subscriptions are not lost.
            add
            {
                ErrorCollectedEventHandler retEvent = errorCollectedEvent;
                ErrorCollectedEventHandler prevEvent;
                do
                {
                    prevEvent = retEvent;
                    // Delegate.Combine with a null previous value returns the new handler itself,
                    // so the first subscription needs no special case.
                    retEvent = System.Threading.Interlocked.CompareExchange(ref errorCollectedEvent, (ErrorCollectedEventHandler)
                                                                 Delegate.Combine(prevEvent, value), prevEvent);
                } while ((object)retEvent != (object)prevEvent);
            }

            // Uses the same compare-and-retry loop as add, with Delegate.Remove; removing a
            // handler that was never added leaves the list unchanged.
            remove
            {
                ErrorCollectedEventHandler retEvent = errorCollectedEvent;
                ErrorCollectedEventHandler prevEvent;
                do
                {
                    prevEvent = retEvent;
                    retEvent = System.Threading.Interlocked.CompareExchange(ref errorCollectedEvent, (ErrorCollectedEventHandler)
                                                                 Delegate.Remove(prevEvent, value), prevEvent);
                } while ((object)retEvent != (object)prevEvent);
            }
        }

        /// <summary>
        /// Backs the public ValidationPerformed event, not ValidationResultReady.
        /// </summary>
        private ValidationResultReadyEventHandler validationResultReadyEvent = null;

        /// <summary>
        /// Event to inform client that validation has been performed
        /// </summary>
        public event ValidationResultReadyEventHandler ValidationPerformed
        {
            // Uses the same compare-and-swap pattern as the ErrorCollected accessors.
            add
            {
                ValidationResultReadyEventHandler retEvent = validationResultReadyEvent;
                ValidationResultReadyEventHandler prevEvent;
                do
                {
                    prevEvent = retEvent;
                    retEvent = System.Threading.Interlocked.CompareExchange(ref validationResultReadyEvent, (ValidationResultReadyEventHandler)
                                                                 Delegate.Combine(prevEvent, value), prevEvent);
                } while ((object)retEvent != (object)prevEvent);
            }
            remove
            {
                ValidationResultReadyEventHandler retEvent = validationResultReadyEvent;
                ValidationResultReadyEventHandler prevEvent;
                do
                {
                    prevEvent = retEvent;
                    retEvent = System.Threading.Interlocked.CompareExchange(ref validationResultReadyEvent, (ValidationResultReadyEventHandler)
                                                                 Delegate.Remove(prevEvent, value), prevEvent);
                } while ((object)retEvent != (object)prevEvent);
            }
        }


        /// <summary>
        /// Backs ValidatyItemReady, which is raised once for each ProjectValidity produced.
        /// </summary>
        private ValidatyItemReadyEventHandler validatyItemReadyEvent = null;

        /// <summary>
        /// Event to inform client that a validity item is ready
        /// </summary>
        public event ValidatyItemReadyEventHandler ValidatyItemReady
        {
            add
            {
                ValidatyItemReadyEventHandler retEvent = validatyItemReadyEvent;
                ValidatyItemReadyEventHandler prevEvent;
                do
                {
                    prevEvent = retEvent;
                    retEvent = System.Threading.Interlocked.CompareExchange(ref validatyItemReadyEvent, (ValidatyItemReadyEventHandler)
                                                                 Delegate.Combine(prevEvent, value), prevEvent);
                } while ((object)retEvent != (object)prevEvent);
            }
            remove
            {
                ValidatyItemReadyEventHandler retEvent = validatyItemReadyEvent;
                ValidatyItemReadyEventHandler prevEvent;
                do
                {
                    prevEvent = retEvent;
                    retEvent = System.Threading.Interlocked.CompareExchange(ref validatyItemReadyEvent, (ValidatyItemReadyEventHandler)
                                                                 Delegate.Remove(prevEvent, value), prevEvent);
                } while ((object)retEvent != (object)prevEvent);
            }
        }

        /// <summary>
        /// Backs ResetValidityItemNeeded, which is raised before plant or multiproject results are
        /// rebuilt.
        /// </summary>
        private ResetValidityItemNeededEventHandler resetValidityItemNeededEventHandler = null;

        /// <summary>
        /// Lets a consumer clear its copy of one owner's items; the owner id passed is the one just
        /// removed from the internal group.
        /// </summary>
        public event ResetValidityItemNeededEventHandler ResetValidityItemNeeded
        {
            add
            {
                ResetValidityItemNeededEventHandler retEvent = resetValidityItemNeededEventHandler;
                ResetValidityItemNeededEventHandler prevEvent;
                do
                {
                    prevEvent = retEvent;
                    retEvent = System.Threading.Interlocked.CompareExchange(ref resetValidityItemNeededEventHandler, (ResetValidityItemNeededEventHandler)
                                                                 Delegate.Combine(prevEvent, value), prevEvent);
                } while ((object)retEvent != (object)prevEvent);
            }
            remove
            {
                ResetValidityItemNeededEventHandler retEvent = resetValidityItemNeededEventHandler;
                ResetValidityItemNeededEventHandler prevEvent;
                do
                {
                    prevEvent = retEvent;
                    retEvent = System.Threading.Interlocked.CompareExchange(ref resetValidityItemNeededEventHandler, (ResetValidityItemNeededEventHandler)
                                                                 Delegate.Remove(prevEvent, value), prevEvent);
                } while ((object)retEvent != (object)prevEvent);
            }
        }

        /// <summary>
        /// Backs the public ValidationResultReady event, which receives the whole group.
        /// </summary>
        private ValidationCompletedEventHandler validationCompletedEventHandler = null;

        public event ValidationCompletedEventHandler ValidationResultReady
        {
            add
            {
                ValidationCompletedEventHandler retEvent = validationCompletedEventHandler;
                ValidationCompletedEventHandler prevEvent;
                do
                {
                    prevEvent = retEvent;
                    retEvent = System.Threading.Interlocked.CompareExchange(ref validationCompletedEventHandler, (ValidationCompletedEventHandler)
                                                                 Delegate.Combine(prevEvent, value), prevEvent);
                } while ((object)retEvent != (object)prevEvent);
            }
            remove
            {
                ValidationCompletedEventHandler retEvent = validationCompletedEventHandler;
                ValidationCompletedEventHandler prevEvent;
                do
                {
                    prevEvent = retEvent;
                    retEvent = System.Threading.Interlocked.CompareExchange(ref validationCompletedEventHandler, (ValidationCompletedEventHandler)
                                                                 Delegate.Remove(prevEvent, value), prevEvent);
                } while ((object)retEvent != (object)prevEvent);
            }
        }
        #endregion Fields and Events

        /// <summary>
        /// Constructor invoked from MasterPlant in Client and Backend context
        /// </summary>
        /// <param name="basePath">Base path</param>
        /// <param name="configurationXml">Configuration Xml</param>
        /// <param name="langCode">Language code</param>
        /// <param name="rm">Resource Manager</param>
        public SVM(string basePath, string configurationXml, string langCode, TxtResourceManager rm)
        {
            // Every failure here ends in CollectException. No handler can be subscribed while the
            // constructor runs, so it always rethrows: a BTException is kept as is and any other
            // exception is replaced by the localized err.UnableInit message.
            try
            {
                // InitSvmCommon comes first so the mode is MonoProject and the localization used
                // by the catch block is set up.
                InitSvmCommon(langCode, rm, SVMMode.MonoProject);
                // Path.Combine returns configurationXml alone when it is an absolute path.
                string ruleFullPath = Path.Combine(basePath, configurationXml);
                // Mono Validate looks up this default DeviceTypeIdentifier key. A null result from
                // ParseRules is stored as well, and it only shows up as an error reported by that
                // Validate call.
                _rulesDictionary = new Dictionary<DeviceTypeIdentifier, Rules>(new DeviceTypeIdentifier.EqualityComparer())
                {
                    { new DeviceTypeIdentifier(), RuleParser.ParseRules(ruleFullPath) }
                };
            }
            catch (Exception e)
            {
                CollectException(e is BTException ? e : new BTException(Localize.GetString("err.UnableInit")));
            }
        }

        /// <summary>
        /// Constructor invoked Multiproject Validation in Server
        /// </summary>
        /// <param name="plantRulesXml">Rules of the validation Plant</param>
        /// <param name="multiProjectValidationXml">Configuration Xml for multiproject validation</param>
        /// <param name="projectRulesXml">Configuration Xml for each project in a plant</param>
        /// <param name="resourceManagers">Resource Managers of all Device Type in a plant</param>
        /// <param name="langCode">Language code</param>
        /// <param name="rm">Resource Manager</param>
        public SVM(string plantRulesXml, string multiProjectValidationXml, Dictionary<DeviceTypeIdentifier, string> projectRulesXml, Hashtable resourceManagers, string langCode, TxtResourceManager rm)
        {
            // Device resource managers are registered before InitSvmCommon sets the caller
            // resource manager and the language. This constructor has no try block, so its
            // exceptions reach the caller unchanged.
            SetDeviceTypeResourceManager(resourceManagers);
            InitSvmCommon(langCode, rm, SVMMode.MultiProject);
            // The argument goes straight to ParseRules with no base path, unlike in the mono
            // constructor.
            _plantRules = RuleParser.ParseRules(plantRulesXml);
            Rules multiProjectRules = RuleParser.ParseRules(multiProjectValidationXml);
            if (multiProjectRules == null)
            {
                _multiProjectRules = null;
            }
            else
            {
                _multiProjectRules = new List<IMultiProjectRule>();
                // Rules that do not implement IMultiProjectRule are dropped without notice, so a
                // rule in the multiproject xml has effect only if its type implements that
                // interface.
                foreach (Rule rule in multiProjectRules.GetRules())
                {
                    if (rule is IMultiProjectRule)
                    {
                        _multiProjectRules.Add((IMultiProjectRule)rule);
                    }
                }
            }
            // Device types whose rules parse to null get no entry, and Add throws
            // ArgumentException if two keys compare equal under
            // DeviceTypeIdentifier.EqualityComparer.
            _rulesDictionary = new Dictionary<DeviceTypeIdentifier, Rules>(new DeviceTypeIdentifier.EqualityComparer());
            foreach (var ruleByDevice in projectRulesXml)
            {
                var rules = RuleParser.ParseRules(ruleByDevice.Value);
                if (rules != null)
                {
                    _rulesDictionary.Add(ruleByDevice.Key, rules);
                }
            }
        }

        /// <summary>
        /// Both constructors share this setup. _langCode is assigned before InitLanguageManager
        /// because that method builds its resource names from it, and HtLeafDescription and the
        /// validity group start fresh.
        /// </summary>
        private void InitSvmCommon(string langCode, TxtResourceManager rm, SVMMode mode)
        {
            _svmMode = mode;
            _langCode = langCode;
            InitLanguageManager();
            Localize.CallerResourceManager = rm;
            HtLeafDescription = new Hashtable();
            _validityStatus = new ProjectValidityGroup();
        }

        /// <summary>
        /// Update the rules file and create new Rules object
        /// </summary>
        /// <param name="rulesFullPath">the full path of the Rule file</param>
        /// <param name="deviceTypeIdentifier">the identifier of devicetype</param>
        public void UpdateRulesFile(string rulesFullPath, DeviceTypeIdentifier deviceTypeIdentifier)
        {
            // Re-parses a rules file and replaces or adds the entry for the device type, and
            // throws NullReferenceException once Dispose has nulled the dictionary. In mono mode
            // Validate only ever reads the default identifier's entry.
            if (_rulesDictionary.ContainsKey(deviceTypeIdentifier))
            {
                // The new parse replaces the old rules even when it returns null.
                _rulesDictionary[deviceTypeIdentifier] = RuleParser.ParseRules(rulesFullPath);
            }
            else
            {
                _rulesDictionary.Add(deviceTypeIdentifier, RuleParser.ParseRules(rulesFullPath));
            }
        }

        /// <summary>
        /// Update the Resource Manager
        /// </summary>
        /// <param name="resourceManager">Resource Manager of Project</param>
        /// <param name="deviceTypeIdentifier">the identifier of devicetype</param>
        public void UpdateResManager(TxtResourceManager resourceManager, DeviceTypeIdentifier deviceTypeIdentifier)
        {
            Localize.AddResManager(deviceTypeIdentifier, resourceManager);
        }

        /// <summary>
        /// Set Devicetype Resource Managers
        /// </summary>
        /// <param name="resourceManagers">Resource Managers of each device type</param>
        public void SetDeviceTypeResourceManager(Hashtable resourceManagers)
        {
            Localize.SetResourceManagerDictionary(resourceManagers);
        }

        /// <summary>
        /// Validate a Project
        /// </summary>
        /// <param name="projectXml">The project to be validated</param>
        public void Validate(XmlDocument projectXml)
        { 
            // The cast picks the overload that takes modified leaves; null means there is no leaf
            // list and is passed unchanged to GetRulesToRun.
            Validate(projectXml, (List<string>)null);
        }

        /// <summary>
        /// Validate a Project
        /// </summary>
        /// <param name="projectXml">The project to be validated</param>
        /// <param name="modifiedLeaves">List of leaves modified</param>
        public void Validate(XmlDocument projectXml, List<string> modifiedLeaves)
        {
            // Returns at once: the checking runs on a new thread, and the results arrive only
            // through the events.
            ThreadStart threadStart = null;
            try
            {
                // A mode mismatch throws here and lands in the outer catch. That catch raises
                // ErrorCollected, or throws to the caller synchronously when nobody is subscribed.
                if (_svmMode != SVMMode.MonoProject)
                {
                    throw new BTException(string.Format(Localize.GetString("err.MethodNotSupported"), "Validate", _svmMode));
                }
                if (threadStart == null)
                {
                    threadStart = () => { 
                        try
                        {
                            // Holding _lockObject for the whole body makes concurrent mono
                            // validations run one after another, and the events below are raised
                            // while the lock is still held.
                            lock (_lockObject)
                            {
                                Rules rules = _rulesDictionary[new DeviceTypeIdentifier()];
                                // ProjectOwnerId marks these results as project results in the
                                // shared group.
                                var projectVal = new ProjectValidity {OwnerId = ProjectValidityGroup.ProjectOwnerId};
                                List<int> checkIdsToClean;
                                // GetRulesToRun narrows the rule set using modifiedLeaves and
                                // reports check ids, which are handed on to UpdateProjectValidity
                                // for the merge.
                                List<Rule> rulesToRun = rules.GetRulesToRun(modifiedLeaves, out checkIdsToClean);
                                projectVal.Merge(DoProjectXmlValidation(projectXml, rulesToRun));
                                // Subscribers receive the merged result from the shared group, not
                                // the raw output of this run.
                                ProjectValidity retVal = UpdateProjectValidity(projectVal, checkIdsToClean);
                                if (validatyItemReadyEvent != null)
                                {
                                    //singleProject always have Guid.Empty
                                    validatyItemReadyEvent(retVal);
                                }
                                if (validationCompletedEventHandler != null)
                                {
                                    // The group is sent after the item and before
                                    // ValidationPerformed, so a subscriber to all three sees them
                                    // in that order.
                                    validationCompletedEventHandler(_validityStatus);
                                }
                                if (validationResultReadyEvent != null)
                                {
                                    validationResultReadyEvent();
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            // The delegate is copied to a local before the null check and the
                            // call. An exception that is not a BTException is replaced by
                            // err.UnableValidate, and with no subscriber the error is dropped.
                            ErrorCollectedEventHandler handler = errorCollectedEvent;
                            if (handler != null)
                            {
                                handler(this, e is BTException ? e : new BTException(Localize.GetString("err.UnableValidate")));
                            }
                        }
                    };
                }
                // Each call starts its own thread, and Thread defaults to IsBackground false, so a
                // running validation keeps the process alive.
                new Thread(threadStart).Start();
            }
            catch (Exception e)
            {
                CollectException(e);
            }
        }

        /// <summary>
        /// Validate a Project
        /// </summary>
        /// <param name="plantXml">The plant description xml</param>
        /// <param name="validationItems">The items to be validated</param>
        public void Validate(XmlDocument plantXml, List<ValidationItem> validationItems)
        {
            // Undefined with null guids and leaves asks for a full validation of every item, the
            // plant and the multiproject rules.
            Validate(plantXml, validationItems, null, null, ValidationReason.Undefined);
        }

        /// <summary>
        /// Validate a Project
        /// </summary>
        /// <param name="plantXml">The plant description xml</param>
        /// <param name="validationItems">The items to be validated</param>
        /// <param name="guids">The affected project Guids</param>
        /// <param name="modifiedLeaves">The leaves modified (can be null)</param>
        /// <param name="validationReason">The reason why the validation is requested</param>
        public void Validate(XmlDocument plantXml, List<ValidationItem> validationItems, List<System.Guid> guids, List<string> modifiedLeaves, ValidationReason validationReason)
        {
            ThreadStart threadStart = null;
            try
            {
                // Same mode guard as in the mono overload, but requiring the other mode.
                if (_svmMode != SVMMode.MultiProject)
                {
                    throw new BTException(string.Format(Localize.GetString("err.MethodNotSupported"), "Validate", _svmMode));
                }
                
                // Only the thread creation happens under _lockObject; the worker itself takes
                // _validationLock, so the reason check of several calls can run at the same time.
                lock (_lockObject)
                {
                    if (threadStart == null)
                    {
                        // The closure holds references to the caller's lists, so the worker sees
                        // any change the caller makes to them after this call.
                        threadStart = () =>
                        {
                            try
                            {
                                ProjectValidationCardinality projectValidationCardinality;
                                bool validatePlant;
                                bool validateMultiPrj;
                                ICollection<System.Guid> prjToValidate;
                                bool optimize;
                                bool deletePrjValidity;

                                // Translates the reason into the work to run. For example,
                                // ProjectModified with two guids returns false, and the worker
                                // then exits without raising any event, not even ErrorCollected.
                                if (!SVM.CheckValidationReason(validationReason, guids, modifiedLeaves,
                                    out projectValidationCardinality, out validatePlant, out validateMultiPrj,
                                    out prjToValidate, out optimize, out deletePrjValidity))
                                {
                                    return; //When we cannot understand reason, exit immediately
                                }

                                // The steps must keep this order: stale validity of deleted
                                // projects goes first, then projects, plant and multiproject
                                // rules. The multiproject rules need the documents collected by
                                // the project step.
                                lock (_validationLock)
                                {
                                    if (deletePrjValidity)
                                    {
                                        // For ProjectDeleted, prjToValidate holds the deleted
                                        // guids, and their entries leave the shared group before
                                        // the group is next reported.
                                        foreach (var guid in prjToValidate)
                                        {
                                            _validityStatus.RemoveGuid(guid);
                                        }
                                    }

                                    Dictionary<System.Guid, XmlDocument> xmlDocuments; //temporary dictionaries of guids and xml
                                    // This step runs even when no project is checked, because it
                                    // also builds xmlDocuments from every item for the
                                    // multiproject step.
                                    SingleProjectsValidation(validationItems, projectValidationCardinality, prjToValidate, modifiedLeaves, out xmlDocuments);

                                    // Every reason except ProjectModified alone sets
                                    // validatePlant.
                                    if (validatePlant)
                                    {
                                        //Parte di validazione impianto
                                        //singleProject alleg.F OwnerId = -101
                                        PlantValidation(plantXml);
                                    }

                                    // Only PlantModified alone skips the multiproject rules.
                                    if (validateMultiPrj)
                                    {
                                        //Parte di validazione Multiproject
                                        //multiproject alleg.E OwnerId = -102
                                        MultiProjectValidation(xmlDocuments);
                                    }
                                }

                                // Raised outside _validationLock, after the worker has finished
                                // all its steps.
                                if (validationCompletedEventHandler != null)
                                {
                                    validationCompletedEventHandler(_validityStatus); //let the caller know
                                }

                                if (validationResultReadyEvent != null)
                                {
                                    validationResultReadyEvent();
                                }
                            }
                            catch (Exception e)
                            {
                                // Maps errors the same way as the mono worker.
                                ErrorCollectedEventHandler handler = errorCollectedEvent;
                                if (handler != null)
                                {
                                    handler(this, e is BTException ? e : new BTException(Localize.GetString("err.UnableValidate")));
                                }
                            }
                        };
                    }
                    new Thread(threadStart).Start();
                }
            }
            catch (Exception e)
            {
                CollectException(e);
            }
        }

        /// <summary>
        /// Collects every item's document by Guid, then checks only the items the cardinality
        /// selects. For example, with SelectedProjects, prjToValidate {B} and items A, B, C, all
        /// three documents are collected and only B is checked. A null validationItems or two items
        /// with the same Guid throw, and the worker reports the error.
        /// </summary>
        private void SingleProjectsValidation(List<ValidationItem> validationItems, ProjectValidationCardinality projectValidationCardinality, ICollection<Guid> prjToValidate,
            List<string> modifiedLeaves, out Dictionary<Guid, XmlDocument> xmlDocuments)
        {
            //Parte di validazione singoli progetti
            xmlDocuments = new Dictionary<Guid, XmlDocument>();
            List<ValidationItem> singleValidationItems = new List<ValidationItem>();
            foreach (var validationItem in validationItems)
            {
                xmlDocuments.Add(validationItem.Guid, validationItem.XmlToValidate);
                if (projectValidationCardinality == ProjectValidationCardinality.AllProjects ||
                    (projectValidationCardinality == ProjectValidationCardinality.SelectedProjects && prjToValidate.Contains(validationItem.Guid)))
                {
                    singleValidationItems.Add(validationItem);
                }
            }
            // Each selected item uses the resource manager and rules of its own device type, and
            // the resource manager is reset after the item's event is raised.
            foreach (var validationItem in singleValidationItems)
            {
                var guid = validationItem.Guid;
                var xmlDocument = validationItem.XmlToValidate;
                var deviceType = validationItem.DeviceType;

                //Set resource manager for current device
                Localize.SetCurrentDeviceRM(deviceType);

                //Get right Rules
                var rulesForDevice = SVMUtility.GetRulesForDevice(_rulesDictionary, deviceType);

                //Actual validation here
                List<int> checkIdsToClean;
                // The same modifiedLeaves list applies to every selected project.
                List<Rule> rulesToRun = rulesForDevice.GetRulesToRun(modifiedLeaves, out checkIdsToClean);
                // Passing the item's Guid ties this validity to its project, whereas the mono path
                // uses Guid.Empty.
                ProjectValidity projectValidity = DoProjectXmlValidation(xmlDocument, rulesToRun, guid);
                projectValidity.SetItemsOwnerId();
                projectValidity.SetItemsGuids();
                // ValidatyItemReady receives the merged result, which also reflects the check ids
                // handed on for this project.
                ProjectValidity retVal = UpdateProjectValidity(projectValidity, checkIdsToClean);
                if (validatyItemReadyEvent != null)
                {
                    validatyItemReadyEvent(retVal);
                }
                Localize.ResetCurrentDeviceRM();
            }
        }

        /// <summary>
        /// Rebuilds all plant results from scratch. Earlier plant entries are removed from the
        /// group and from consumers, then the plant xml is checked against every plant rule with no
        /// leaf filtering.
        /// </summary>
        private void PlantValidation(XmlDocument plantXml)
        {
            _validityStatus.RemoveOwnerId(ProjectValidityGroup.PlantOwnerId); //Removing from list Plant validity status
            if (resetValidityItemNeededEventHandler != null)
            {
                resetValidityItemNeededEventHandler(this, ProjectValidityGroup.PlantOwnerId); //Let's cleanup consumer's list from Plant validity status
            }
            // With null plant rules, DoProjectXmlValidation returns an empty validity, so the
            // plant entries are only cleared.
            ProjectValidity plantProjectValidity = DoProjectXmlValidation
                (plantXml, _plantRules == null ? null : _plantRules.GetRules());
            // The validity is split by ToHomogeneousList, and each part is tagged PlantOwnerId,
            // merged with no check ids and raised. The raised object is pv itself, not the merged
            // validity that UpdateProjectValidity returns.
            List<ProjectValidity> plantProjectValidityList = plantProjectValidity.ToHomogeneousList();
            foreach (ProjectValidity pv in plantProjectValidityList)
            {
                pv.OwnerId = ProjectValidityGroup.PlantOwnerId;
                UpdateProjectValidity(pv, null);
                if (validatyItemReadyEvent != null)
                {
                    validatyItemReadyEvent(pv);
                }

            }
        }

        /// <summary>
        /// Follows the same clear, rebuild and raise sequence as PlantValidation, using
        /// MultiProjectOwnerId and the cross-project rules over all collected documents.
        /// </summary>
        private void MultiProjectValidation(Dictionary<Guid, XmlDocument> projects)
        {
            _validityStatus.RemoveOwnerId(ProjectValidityGroup.MultiProjectOwnerId);
            if (resetValidityItemNeededEventHandler != null)
            {
                resetValidityItemNeededEventHandler(this, ProjectValidityGroup.MultiProjectOwnerId);
            }
            ProjectValidity projectValidity = DoMultiProjectXmlValidation(projects);
            
            List<ProjectValidity> projectValidityList = projectValidity.ToHomogeneousList();
            foreach (ProjectValidity pv in projectValidityList)
            {
                pv.OwnerId = ProjectValidityGroup.MultiProjectOwnerId;
                UpdateProjectValidity(pv, null);
                if (validatyItemReadyEvent != null)
                {
                    validatyItemReadyEvent(pv);
                }
            }
        }

        /// <summary>
        /// Maps a reason to the work to do and returns false when the request cannot be served.
        /// Single reasons go through the switch, and any other value counts as a combination. For
        /// example, ProjectDeleted | ProjectAdded (0x0C) keeps all-project, plant and multiproject
        /// validation, sets deletePrjValidity and returns true, while 0x10 has an unknown bit and
        /// returns false.
        /// </summary>
        private static bool CheckValidationReason(ValidationReason validationReason, List<System.Guid> prjGuids,
            List<string> modifiedLeaves, out ProjectValidationCardinality projectValidationCardinality, out bool validatePlant, out bool validateMultiPrj,
            out ICollection<System.Guid> prjToValidate, out bool optimizeValidation, out bool deletePrjValidity)
        {
            // The defaults describe a full validation; each case overrides them, and combined
            // reasons keep them.
            prjToValidate = new List<System.Guid>();
            // True only for a non-empty leaf list, so both null and an empty list give false.
            optimizeValidation = modifiedLeaves != null && modifiedLeaves.Count > 0;
            projectValidationCardinality = ProjectValidationCardinality.AllProjects;
            validateMultiPrj = true;
            validatePlant = true;
            deletePrjValidity = false;
            switch (validationReason)
            {
                // ProjectModified needs exactly one guid: null, empty or two guids return false
                // and the worker stops.
                case ValidationReason.ProjectModified:
                    projectValidationCardinality = ProjectValidationCardinality.SelectedProjects;
                    validatePlant = false;
                    validateMultiPrj = true;
                    var resReason = prjGuids != null && prjGuids.Count == 1;
                    if (resReason)
                    {
                        prjToValidate = prjGuids;
                    }
                    return resReason;
                // PlantModified ignores the guids: no project is checked and the multiproject
                // rules are skipped.
                case ValidationReason.PlantModified:
                    projectValidationCardinality = ProjectValidationCardinality.Nothing;
                    validatePlant = true;
                    validateMultiPrj = false;
                    return true;
                // ProjectAdded checks only the listed projects, at least one guid, plus the plant
                // and multiproject rules.
                case ValidationReason.ProjectAdded:
                    projectValidationCardinality = ProjectValidationCardinality.SelectedProjects;
                    validatePlant = true;
                    validateMultiPrj = true;
                    var resReason2 = prjGuids != null && prjGuids.Count >= 1;
                    if (resReason2)
                    {
                        prjToValidate = prjGuids;
                    }
                    return resReason2;
                // ProjectDeleted checks no project but marks the listed guids for removal, then
                // revalidates the plant and multiproject rules.
                case ValidationReason.ProjectDeleted:
                    projectValidationCardinality = ProjectValidationCardinality.Nothing;
                    validatePlant = true;
                    validateMultiPrj = true;
                    deletePrjValidity = true;
                    var resReason3 = prjGuids != null && prjGuids.Count >= 1;
                    if (resReason3)
                    {
                        prjToValidate = prjGuids;
                    }
                    return resReason3;
                case ValidationReason.Undefined:
                    projectValidationCardinality = ProjectValidationCardinality.AllProjects;
                    validatePlant = true;
                    validateMultiPrj = true;
                    return true;
            }
            // Combined reasons: a general validation, first removing the validity of the deleted projects if one of them is ProjectDeleted
            deletePrjValidity = (validationReason & ValidationReason.ProjectDeleted) != 0;
            // With null guids the empty default list stays, so the removal loop in the worker does
            // nothing.
            prjToValidate = prjGuids ?? prjToValidate;
            // Returns true only when no bit outside the four known reasons is set.
            return (validationReason & ~(ValidationReason.ProjectModified | ValidationReason.PlantModified | ValidationReason.ProjectDeleted | ValidationReason.ProjectAdded)) == 0;
        }

        /// <summary>
        /// Merges new results into the shared group, passing the check ids, stores the merged
        /// validity and returns it for the events.
        /// </summary>
        private ProjectValidity UpdateProjectValidity(ProjectValidity prjVal, List<int> checkIds)
        {
            ProjectValidity mergedPv = _validityStatus.GetMergedProjectValidity(prjVal, checkIds);
            _validityStatus.SetProjectValidity(mergedPv);
            return mergedPv;
        }

        private ProjectValidity DoMultiProjectXmlValidation(Dictionary<Guid, XmlDocument> allXmlDocs)
        {
            // Uses the current HtLeafDescription, so a table replaced by ChangeLanguage applies to
            // later calls.
            return DoMultiProjectXmlValidation(allXmlDocs, _multiProjectRules, HtLeafDescription);
        }

        private static ProjectValidity DoMultiProjectXmlValidation(
            Dictionary<Guid, XmlDocument> allXmlDocs, List<IMultiProjectRule> multiPrjRules, Hashtable htLeafDescription)
        {
            ProjectValidity retVal = new ProjectValidity();
            // With no multiproject rules the result is empty but still carries
            // MultiProjectOwnerId.
            if (multiPrjRules != null)
            {
                multiPrjRules.ForEach(rule => retVal.Merge(rule.Validate(allXmlDocs, htLeafDescription)));
            }

            retVal.OwnerId = ProjectValidityGroup.MultiProjectOwnerId;
            return retVal;
        }

        /// <summary>
        /// Validates a project xml against the given rules
        /// </summary>
        /// <param name="prj">The xml containing the project</param>
        /// <param name="rules">The rules to apply</param>
        /// <returns>The resulting project validity</returns>
        private ProjectValidity DoProjectXmlValidation(XmlDocument prj, IEnumerable<Rule> rules)
        {
            return DoProjectXmlValidation(prj, rules, Guid.Empty);
        }

        private ProjectValidity DoProjectXmlValidation(XmlDocument prj, IEnumerable<Rule> rules, Guid guid)
        {
            // The new validity is tagged ProjectOwnerId; the plant and multiproject callers
            // overwrite that tag on each split part.
            ProjectValidity projectValidity = new ProjectValidity(ProjectValidityGroup.ProjectOwnerId, guid);
            if (rules == null)
            {
                return projectValidity;
            }

            foreach (Rule rule in rules)
            {
                // The document is parsed into an XDocument again for every rule, so the cost grows
                // with the number of rules times the document size. Rules that decline are skipped
                // entirely.
                if (rule.CheckIfCanBeApplied(System.Xml.Linq.XDocument.Parse(prj.OuterXml)))
                {
                    var retVal = rule.Validate(prj, HtLeafDescription);
                    // Each item is tagged with the producing rule's CheckId before the merge.
                    retVal.SetItemsCheckId(rule.CheckId);
                    projectValidity.Merge(retVal);
                }
            }

            return projectValidity;
        }

        /// <summary>
        /// Copies a document through its InnerXml text and adds a guid attribute, holding the
        /// Guid's default string form, to the root element. Load failures and a missing root become
        /// a BTException with the cause attached, and any other failure is wrapped in one.
        /// </summary>
        private static XmlDocument CloneXmlDocumentAddingGuidAttributeToRoot(XmlDocument startDoc, Guid guid)
        {
            try
            {
                //Loading
                XmlDocument prjLoaded = new XmlDocument();
                try
                {
                    prjLoaded.LoadXml(startDoc.InnerXml);
                }
                catch (Exception e)
                {
                    throw new BTException("Unable loading xml", e);
                }
                //Attribute creation
                XmlAttribute xmlAttribute = prjLoaded.CreateAttribute("guid");
                xmlAttribute.Value = guid.ToString();
                try
                {
                    prjLoaded.DocumentElement.Attributes.Append(xmlAttribute);
                }
                catch (NullReferenceException e)
                {
                    throw new BTException("Unable appending guid to xmlDocument", e);
                }

                return prjLoaded;
            }
            catch (Exception e)
            {
                throw e is BTException ? e : new BTException("Unable cloning xml document", e);
            }
        }

        /// <summary>
        /// Does nothing when the language code is unchanged, even if a new leaf table is given.
        /// Otherwise it replaces the table when that is non-null, then the language and resource
        /// manager; _langCode is set before InitLanguageManager, which reads it.
        /// </summary>
        [Obsolete("Use ChangeLanguage(string, TxtResourceManager)")]
        /// <summary>
        /// Change visualization language
        /// </summary>
        /// <param name="langCode">Language code</param>
        /// <param name="masterResource">The main plant resource manager</param>
        /// <param name="htLeafDescription">Hashtable of leaves description</param>
        public void ChangeLanguage(string langCode, TxtResourceManager masterResource, Hashtable htLeafDescription)
        {
            if (_langCode.Equals(langCode))
            {
                return;
            }
            if (htLeafDescription != null)
            {
                HtLeafDescription = htLeafDescription;
            }
            _langCode = langCode;
            Localize.CallerResourceManager = masterResource;
            InitLanguageManager();
        }

        /// <summary>
        /// Change visualization language
        /// </summary>
        /// <param name="langCode">Language code</param>
        /// <param name="masterResource">The main plant resource manager</param>
        public void ChangeLanguage(string langCode, TxtResourceManager masterResource)
        {
            // Passing null keeps the current HtLeafDescription.
            ChangeLanguage(langCode, masterResource, null);
        }

        /// <summary>
        /// Improve Garbage collection performance
        /// </summary>
        public void Dispose()
        {
            // Drops the rule sets, so later Validate or UpdateRulesFile calls fail on the null
            // dictionary. Events and the validity group are left as they are.
            if (_rulesDictionary != null)
            {
                _rulesDictionary.Clear();
                _rulesDictionary = null;
            }
        }

        private void InitLanguageManager()
        {
            // Resources are loaded from "SVM.Resources", with a name built from the language code,
            // in the directory of the executing assembly.
            Localize.SvmResourceManager = LanguageManager.InitLanguage("SVM.Resources",
                String.Format("SVM.strings.{0}", _langCode),
                _langCode,
                Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
            );
        }

        /// <summary>
        /// Subscribers receive the original exception. With no subscriber it is thrown on the
        /// calling thread, and any non-BTException becomes err.UnableInit, including those from
        /// Validate.
        /// </summary>
        private void CollectException(Exception exception)
        {
            if (errorCollectedEvent != null)
            {
                errorCollectedEvent(this, exception);
            }
            else
            {
                // throw SVM Exception only if there's no caller 
                throw exception is BTException ? exception : new BTException(Localize.GetString("err.UnableInit"));
            }
        }
    }
}
