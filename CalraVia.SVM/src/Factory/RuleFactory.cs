/*
 * Turns a rule name read from the rule XML into a rule object. GetRule lowercases the name,
 * matches it against the lowercase name constants below, and passes the same XmlNode to the
 * constructor of the matching rule class, which reads its own settings from it. No state is kept
 * between calls, so each call builds a new rule. A name with no matching constant ends the lookup
 * with a BTException whose text is looked up through Localize.
 */
using System;
using System.Text;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Model;
using CalraVia.SVM.Model.RulesImplementation;
using CalraVia.SVM.Model.RulesImplementation.AddressOverlap;
using CalraVia.SVM.Model.RulesImplementation.CustomRules;
using CalraVia.SVM.Model.RulesImplementation.DependencyRules;
using CalraVia.SVM.Model.RulesImplementation.EqualityRules;
using CalraVia.SVM.Model.RulesImplementation.ExistOnValueRules;
using CalraVia.SVM.Model.RulesImplementation.NumerosityRules;
using CalraVia.SVM.Model.RulesImplementation.PlantRules;
using CalraVia.SVM.Model.RulesImplementation.RangeRules;
using CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules;
using CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.ConditionedDynamicValueDependencyRules;
using CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules.DynamicValueDependencyRules;

namespace CalraVia.SVM.Factory
{
    /// <summary>
    /// Holds only constant names, so one instance can build any number of rules.
    /// </summary>
    class RuleFactory
    {
        /// <summary>
        /// Each constant is the lowercase XML name of one rule kind. GetRule lowercases the
        /// incoming name before the switch, so a constant containing an uppercase letter could
        /// never match; new names must be written in lowercase. The values must also stay distinct,
        /// since C# rejects duplicate case labels at compile time.
        /// </summary>
        private const string _svmXMLRulesNetmask = "netmask";
        private const string _svmXMLRulesEquality = "equality";
        private const string _svmXMLRulesInequality = "inequality";
        private const string _svmXMLRulesInclusion = "inclusion";
        private const string _svmXMLRulesExclusion = "exclusion";        
        private const string _svmXMLRulesDynamicvalueconflict = "dynamicvalueconflict";
        private const string _svmXMLRulesDynamicvaluedependency = "dynamicvaluedependency";
        private const string _svmXMLRulesDynamicminimumWithvalue = "dynamicminimum_with_value";
        private const string _svmXMLRulesDynamicmaximumWithvalue = "dynamicmaximum_with_value";
        private const string _svmXMLRulesMinimum = "minimum";
        private const string _svmXMLRulesMaximum = "maximum";
        private const string _svmXMLRulesMinimumWithvalue = "minimum_with_value";
        private const string _svmXMLRulesMaximumWithvalue = "maximum_with_value";
        private const string _svmXMLRulesDependency = "dependency";
        private const string _svmXMLRulesConflict = "conflict";  
        private const string _svmXMLRulesInversedependency = "inversedependency";
        private const string _svmXMLRulesInverseconflict = "inverseconflict";
        private const string _svmXMLRulesValuedependency = "valuedependency";
        private const string _svmXMLRulesValueconflict = "valueconflict";
        private const string _svmXMLRulesExistonvalue = "existonvalue";
        private const string _svmXMLRulesNotexistonvalue = "notexistonvalue";
        private const string _svmXMLRulesInrange = "inrange";
        private const string _svmXMLRulesOutofrange = "outofrange";
        private const string _svmXMLRulesComplexinrange = "complexinrange";
        private const string _svmXMLRulesComplexoutofrange = "complexoutofrange";
        

        /// <summary>
        /// The names from here down are not all spelled like the classes they select:
        /// "dynamicopenaddressdependency" builds a DynamicValueDependencyForAddressesRule and
        /// "pwdopen" builds a PasswordOpenRule. Search by the string value when tracing a rule from
        /// the XML.
        /// </summary>
        private const string _svmXMLRulesDynamicvaluedependencyForaddresses = "dynamicopenaddressdependency";
        private const string _svmXMLRulesSubnetmaskcheck = "subnetmaskcheck";
        private const string _svmXMLRulesAddressesoverlap = "addressesoverlap";
        private const string _svmXMLRulesPasswordopen = "pwdopen";
        private const string _svmXMLRulesMacaddress = "macaddress";
        private const string _svmXMLRulesAddressesoverlapmultiprj = "addressesoverlapmultiproject";
        private const string _svmXMLRulesConditionedDynamicValueDependency = "conditioneddynamicvaluedependency";
        private const string _svmXMLRulesConditionedDynamicValueConflict = "conditioneddynamicvalueconflict";

        private const string _svmXMLRulesBFACodeLengthcheck = "bfacodelengthcheck";

        /// <summary>
        /// Builds the rule named by ruleName from node n. The node is handed on unchanged and not
        /// read here, so any check of its content happens in the rule constructor, and exceptions
        /// thrown there pass through to the caller. A null ruleName fails at ToLower with a
        /// NullReferenceException before any matching.
        /// </summary>
        internal Rule GetRule(string ruleName, XmlNode n)
        {
            // ToLower makes the match case-insensitive, so "Equality", "EQUALITY" and "equality"
            // all reach the EqualityRule case. It uses the current culture's casing rules.
            switch (ruleName.ToLower())
            {
                case _svmXMLRulesEquality:
                    return new EqualityRule(n);
                case _svmXMLRulesInequality:
                    return new InequalityRule(n);
                case _svmXMLRulesInclusion:
                    return new InclusionRule(n);
                case _svmXMLRulesExclusion:
                    return new ExclusionRule(n);
                case _svmXMLRulesMinimum:
                    return new MinimumRule(n);
                case _svmXMLRulesMaximum:
                    return new MaximumRule(n);
                case _svmXMLRulesMinimumWithvalue:
                    return new MinimumWithValueRule(n);
                case _svmXMLRulesMaximumWithvalue:
                    return new MaximumWithValueRule(n);
                case _svmXMLRulesDependency:
                    return new DependencyRule(n);
                case _svmXMLRulesConflict:
                    return new ConflictRule(n);
                case _svmXMLRulesInversedependency:
                    return new InverseDependencyRule(n);
                case _svmXMLRulesInverseconflict:
                    return new InverseConflictRule(n);
                case _svmXMLRulesValuedependency:
                    return new ValueDependecyRule(n);
                case _svmXMLRulesValueconflict:
                    return new ValueConflictRule(n);
                case _svmXMLRulesExistonvalue:
                    return new ExistOnValueRule(n);
                case _svmXMLRulesNotexistonvalue:
                    return new NotExistOnValueRule(n);
                case _svmXMLRulesInrange:
                    return new InRangeRule(n);
                case _svmXMLRulesOutofrange:
                    return new OutOfRangeRule(n);
                case _svmXMLRulesComplexinrange:
                    return new ComplexInRangeRule(n);
                case _svmXMLRulesComplexoutofrange:
                    return new ComplexOutOfRangeRule(n);
                case _svmXMLRulesNetmask:
                    return new NetmaskRule(n);
                case _svmXMLRulesDynamicvalueconflict:
                    return new DynamicValueConflictRule(n);
                case _svmXMLRulesDynamicvaluedependency:
                    return new DynamicValueDependencyRule(n);
                case _svmXMLRulesDynamicmaximumWithvalue:
                    return new DynamicMaximumWithValueRule(n);
                case _svmXMLRulesDynamicminimumWithvalue:
                    return new DynamicMinimumWithValueRule(n);

                case _svmXMLRulesDynamicvaluedependencyForaddresses:
                    return new DynamicValueDependencyForAddressesRule(n);
                
                case _svmXMLRulesSubnetmaskcheck:
                    return new SubnetMaskCheckRule(n);
                case _svmXMLRulesAddressesoverlap:
                    return new AddressOverlapRule(n);
                case _svmXMLRulesPasswordopen:
                    return new PasswordOpenRule(n);
                case _svmXMLRulesMacaddress:
                    return new MacAddressRule(n);
                case _svmXMLRulesAddressesoverlapmultiprj:
                    return new AddressOverlapMultiProject(n);
                case _svmXMLRulesConditionedDynamicValueDependency:
                    return new ConditionedDynamicValueDependencyRule(n);
                case _svmXMLRulesConditionedDynamicValueConflict:
                    return new ConditionedDynamicValueConflictRule(n);
                case _svmXMLRulesBFACodeLengthcheck:
                    return new BFACodeLengthCheckRule(n);
                
                // Any name not listed above lands here. The localized "err.NameNotValid" text is
                // formatted with the name as passed in, not the lowercased one, so the message
                // shows what the XML actually said.
                default:
                    throw new BTException(Localize.GetString("err.NameNotValid", ruleName));

            }
        }
    }
}
