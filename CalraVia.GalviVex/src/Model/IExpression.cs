using System;
using CalraVia.GalviVex.Utility;
using System.Windows.Forms;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Tipi di operatori delle condizioni
    /// </summary>
    internal enum ConditionOperator
    {
        /// <summary>
        /// Non definito
        /// </summary>
        Undefined = 0,

        /// <summary>
        /// ==
        /// </summary>
        Equal,

        /// <summary>
        /// !=
        /// </summary>
        NotEqual,

        /// <summary>
        /// >
        /// </summary>
        GreaterThan,

        /// <summary>
        /// <
        /// </summary>
        LessThan,

        /// <summary>
        /// >=
        /// </summary>
        GreaterEqualThan,

        /// <summary>
        /// <=
        /// </summary>
        LessEqualThan,

        /// <summary>
        /// in
        /// </summary>
        In,

        /// <summary>
        /// It contains a string
        /// </summary>
        ContainsStr,

        /// <summary>
        /// It starts with a string
        /// </summary>
        StartWith,

        /// <summary>
        /// It ends with a string
        /// </summary>
        EndWith,

        /// <summary>
        /// a < x < b
        /// </summary>
        InsideRange,

        /// <summary>
        /// x < a or > b
        /// </summary>
        OutsideRange
    }

    /// <summary>
    /// Enumerativo degli stati delle entità
    /// </summary>
    internal enum EntityStatus
    {
        /// <summary>
        /// Presenti e OK
        /// </summary>
        Ok,

        /// <summary>
        /// Non presenti o con un errore
        /// </summary>
        Error,

        /// <summary>
        /// Presenti con un warning
        /// </summary>
        Warning
    }

    /// <summary>
    /// Enumerativo per delle origini di un evento
    /// </summary>
    internal enum E_EvOriginType
    {
        /// <summary>
        /// Parametro
        /// </summary>
        Parameter = 0,

        /// <summary>
        /// Foglia parameter
        /// </summary>
        Leaf
    }

    /// <summary>
    /// Operatori all'interno di una condizione di un evento
    /// </summary>
    internal enum E_EvOriginOperator
    {
        /// <summary>
        /// Non specificato
        /// </summary>
        NotSetted = 0,
        
        /// <summary>
        /// &&
        /// </summary>
        And,
        
        /// <summary>
        /// ||
        /// </summary>
        Or
    }

    /// <summary>
    /// Tipi di azioni accettate
    /// </summary>
    [FlagsAttribute]
    internal enum EventStart
    {
        /// <summary>
        /// Non definito
        /// </summary>
        Undefined,

        /// <summary>
        /// All'avvio
        /// </summary>
        OnInit,

        /// <summary>
        /// In runtime
        /// </summary>
        Runtime
    }

    /// <summary>
    /// Tipi di evento
    /// </summary>
    internal enum EventType
    {
        /// <summary>
        /// Non definito
        /// </summary>
        Undefined,

        /// <summary>
        /// Evento su aggiunta di un item
        /// </summary>
        OnAddItem = 1,

        /// <summary>
        /// Evento su rimozione di un item
        /// </summary>
        OnRemoveItem = 2,

        /// <summary>
        /// Evento su modifica del valore di una cella
        /// </summary>
        OnCellValueModified = 3,

        /// <summary>
        /// Evento su aggiunta/rimozione di un item
        /// </summary>
        OnAddOrRemoveItem = 4,

        /// <summary>
        /// Evento su modifica della stringa di un parametro
        /// </summary>
        OnStringValueModified = 5,

        /// <summary>
        /// Evento su impostazione valore parametro
        /// </summary>
        OnSetParamValue = 6,
    }

    /// <summary>
    /// Tipi di evento
    /// </summary>
    internal enum EventTypes
    {
        /// <summary>
        /// Non definito
        /// </summary>
        undefined = 0,

        /// <summary>
        /// Abilita proprietà
        /// </summary>
        enable_property = 1,

        /// <summary>
        /// Disabilita proprietà
        /// </summary>
        disable_property = 2,

        /// <summary>
        /// Nasconde proprietà
        /// </summary>
        hide_property = 3,

        /// <summary>
        /// Mostra proprietà
        /// </summary>
        show_property = 4,

        /// <summary>
        /// Imposta il valore di una proprietà
        /// </summary>
        set_property_value = 5,

        /// <summary>
        /// Imposta il valore di una proprietà al valore di default
        /// </summary>
        reset_to_default = 6,

        /// <summary>
        /// Abilta un dynamic node
        /// </summary>
        run_enable_dynamic_node = 7,

        /// <summary>
        /// Disabilita un dynamic node
        /// </summary>
        run_disable_dynamic_node = 8,

        /// <summary>
        /// Modifica regexp
        /// </summary>
        change_regexp = 9,

        /// <summary>
        /// Modifica il contenuto
        /// </summary>
        changeContent = 10,

        /// <summary>
        /// Modifica range
        /// </summary>
        change_range = 11
    }
}
