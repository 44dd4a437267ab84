Option Strict On
Option Explicit On

Imports System.Xml
Imports System.IO
Imports CalraVia.Core.v3.Import
Imports CyneVex
Imports MagratheaUGOBTCore.Classes
Imports MagratheaUGOBTCore

Partial Public Class ConnectorInterface

    ''' <summary>
    ''' Callback for the end of an asynchronous import, export or insert. AsyncAction says which
    ''' of the three finished, so one handler can serve all of them. Result is a plain Boolean,
    ''' so this signature carries only success or failure and none of the negative codes from
    ''' the matching result enums. Parameter maps String keys to Object values. Under Option
    ''' Strict On, as this file sets, a handler must convert each value explicitly before using
    ''' it as its real type.
    ''' </summary>
    Public Delegate Sub AsyncResultEventHandler(AsyncAction As ConnectorInterface.enAsyncResultAction, Result As Boolean, Parameter As Dictionary(Of String, Object))

    ''' <summary>
    ''' Progress callback for MHZ work. Percentage is a plain Integer and nothing in this type
    ''' limits it to 0 through 100. A handler that sets a progress bar from it should clamp the
    ''' value first. There is no action argument, so this value alone cannot tell a handler
    ''' which operation is reporting.
    ''' </summary>
    Public Delegate Sub ProgressMHZStateEventHandler(Percentage As Integer)

    ''' <summary>
    ''' Numbering starts at 1, so no member has the value 0. An uninitialised variable of this
    ''' type defaults to 0, which is therefore not a valid action. That makes an unset action
    ''' detectable by comparing with 0. Converting an Integer with CType does not fail on an
    ''' undefined value. Check with [Enum].IsDefined before trusting a number received from
    ''' outside.
    ''' </summary>
    Public Enum enAsyncResultAction
        ''' <summary>
        ''' The detailed import codes in enImportMHZ and enImportMHZAsync include
        ''' enNoErrorWithWarning = -12. Its name marks it as not an error even though it is
        ''' negative. A test of "result &lt; 0 means failure" would treat it as a failure, so
        ''' compare against the named members instead.
        ''' </summary>
        [ImportMHZ] = 1
        ''' <summary>
        ''' The export result codes, enExportMHZ and enExportMHZAsync, have the same members
        ''' with the same values. A result can be converted from one to the other by cast only
        ''' while the two stay aligned.
        ''' </summary>
        [ExportMHZ] = 2
        ''' <summary>
        ''' enInsertMHZAsync shares values -1 through -12 with enImportMHZAsync but adds
        ''' enProjectNotinitialise = -13. Converting an insert code to the import enum by cast
        ''' would give an undefined value for -13.
        ''' </summary>
        [InsertMHZ] = 3
    End Enum


#Region " Enumeratori "

    ''' <summary>
    ''' Tipo di conversione
    ''' </summary>
    Public Enum enAutomaticAddressing
        ''' <summary>
        ''' Indirizzamento automatico eseguito con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico 
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono dati
        ''' </summary>
        [enNoData] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore durante l'estrazione dei dispositivi
        ''' </summary>
        [enDbDataError] = -4
        ''' <summary>
        ''' Progetto non inizializzato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Errore: Dispositivo alimentatore che ha molti bus di casa in topologia ad anello
        ''' </summary>
        [enSystemTypeError] = -6
        ''' <summary>
        ''' Dll Busy 
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di conversione configurator
    ''' </summary>
    Private Enum enMakePresetConfig
        ''' <summary>
        ''' Conversione effettuata con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico 
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono dati
        ''' </summary>
        [enNodata] = -2
    End Enum
    ''' <summary>
    ''' Tipo di inizializzazione
    ''' </summary>
    Public Enum enResultInit
        ''' <summary>
        ''' Inizializzazione libreria correttamente completata
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' I parametri in ngresso sono vuoti
        ''' </summary>
        [enNoDBCatalogue] = -1
        ''' <summary>
        ''' Errore: i parametri in ingresso sono vuoti
        ''' </summary>
        [enNoNoDBProject] = -2
        ''' <summary>
        ''' Errore: durante l'inizializzazione di SQLConnector
        ''' </summary>
        [enSqlConnectorError] = -3
        ''' <summary>
        ''' Errore: durante l'inizializzazione di Connector Interface
        ''' </summary>
        [enErrorInitSqlConnector] = -4
        ''' <summary>
        ''' Errore: Aprendo il DB del catalogo
        ''' </summary>
        [enErrorOpenDBCatalogue] = -5
        ''' <summary>
        ''' Errore: Aprendo il DB di progetto
        ''' </summary>
        [enErrorOpenDBProject] = -6
        ''' <summary>
        ''' Errore: nel caricamento dei dati statici
        ''' </summary>
        [enErrorLoadingStaticData] = -7
        ''' <summary>
        ''' Dll Busy 
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo Apertura progetto
    ''' </summary>
    Public Enum enLoadProject
        ''' <summary>
        ''' Apertura caricment progetto effettuata con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono dati
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: File di progetto non trovato
        ''' </summary>
        [enFileNotFound] = -4
        ''' <summary>
        ''' Errore: Aprendo il DB di progetto
        ''' </summary>
        [enErrorOpenDBProject] = -6
        ''' <summary>
        ''' Errore progetto non inizializzato
        ''' </summary>
        [enProjectNotinitialise] = -7
        ''' <summary>
        ''' Errore caricamento progetto
        ''' </summary>
        [enProjectErrorLoading] = -8
        ''' <summary>
        ''' Dll Busy 
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo Creazione progetto
    ''' </summary>
    Public Enum enNewProject
        ''' <summary>
        ''' Creazione progetto andata a buon fine
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' I parametri in ingresso non validi
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: durante l'inserimento dei dati a DB
        ''' </summary>
        [enErrorDuringInsert] = -4
        ''' <summary>
        ''' Errore: Aprendo il DB di progetto
        ''' </summary>
        [enErrorOpenDBProject] = -6
        ''' <summary>
        ''' Dll Busy 
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
        Success = enNoError
    End Enum

    ''' <summary>
    ''' Tipo Chiusura progetto
    ''' </summary>
    Public Enum enCloseProject
        ''' <summary>
        ''' Chiusura progetto andata a buon fine
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono dati da processare
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: durante l'inserimento dei dati a DB
        ''' </summary>
        [enErrorDuringInsert] = -4
        ''' <summary>
        ''' Errore: Aprendo il DB di progetto
        ''' </summary>
        [enErrorOpenDBProject] = -6
        ''' <summary>
        ''' Errore progetto non inizializzato
        ''' </summary>
        [enProjectNotinitialise] = -7

        ''' <summary>
        ''' Dll busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di lista delle famiglie
    ''' </summary>
    Public Enum enListFamilies
        ''' <summary>
        ''' Creazione lista delle famiglie avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono gateway tra i dati caricati
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di lista brand
    ''' </summary>
    Public Enum enListBrand
        ''' <summary>
        ''' Creazione lista gateway avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono gateway tra i dati caricati
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di lista icone
    ''' </summary>
    Public Enum enListIcon
        ''' <summary>
        ''' Creazione lista icone avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono icone tra i dati caricati
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di lista sottotipi icona per keyObject
    ''' </summary>
    Public Enum enListIconSubTypeForKeyObject
        ''' <summary>
        ''' Creazione lista sottotipi icona avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono sottotipi icona tra i dati caricati
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di lista line
    ''' </summary>
    Public Enum enListLine
        ''' <summary>
        ''' Creazione lista line avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono line tra i dati caricati
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di lista keyObject by collection
    ''' </summary>
    Public Enum enListKeyObjectByCollection
        ''' <summary>
        ''' Creazione lista gateway avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono collection tra i dati caricati
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: caricare prima un progetto
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di lista box
    ''' </summary>
    Public Enum enListBox
        ''' <summary>
        ''' Creazione lista box avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono box tra i dati caricati
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: caricare prima un progetto
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di lista gateway by device
    ''' </summary>
    Public Enum enListGatewayByDevice
        ''' <summary>
        ''' Creazione lista gateway by device avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono gateway con un determinato tipo di questo device
        ''' </summary>
        [enNoData] = -2
        ''' <summary>
        ''' Errore nella gestione del dizionario
        ''' </summary>
        [enDictionaryError] = -3
        ''' <summary>
        ''' Errore durante l'estrazione dei dati via SQL
        ''' </summary>
        [enDbDataError] = -4
    End Enum

    ''' <summary>
    ''' Tipo di lista device by gateway
    ''' </summary>
    Public Enum enListDeviceByGateway
        ''' <summary>
        ''' Creazione lista device by gateway avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono device per questo gateway
        ''' </summary>
        [enNoData] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: dati in ingresso non validi
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Errore: progetto non inizializzato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Errore nella gestione del dizionario
        ''' </summary>
        [enDictionaryError] = -6
        ''' <summary>
        ''' Errore durante l'estrazione dei dati via SQL
        ''' </summary>
        [enDbDataError] = -7
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di lista keyObject by collection
    ''' </summary>
    Public Enum enListCollection
        ''' <summary>
        ''' Creazione lista collection avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono collection tra i dati caricati
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: caricare prima un progetto
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di lista System
    ''' </summary>
    Public Enum enListSystem
        ''' <summary>
        ''' Creazione lista System avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono System tra i dati caricati
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: caricare prima un progetto
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di Lista Devices
    ''' </summary>
    Public Enum enListDevice
        ''' <summary>
        ''' Creazione lista devices avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono devices tra i dati caricati
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: la collectio richiesta è vuota
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Errore: caricare prima un progetto
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di Lista gruppi
    ''' </summary>
    Public Enum enListGroup
        ''' <summary>
        ''' Creazione lista gruppi avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono gruppi tra i dati caricati
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: dati in ingresso non validi
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Errore: caricare prima un progetto
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di Lista Device by group
    ''' </summary>
    Public Enum enListDeviceByGroup
        ''' <summary>
        ''' Creazione lista gruppi avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono gruppi tra i dati caricati
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: Room è nulla
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Errore: caricare prima un progetto
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Errore: durante l'aggiornamento dei device
        ''' </summary>
        [enErrorDuringUpdate] = -6
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo Leggi Gruppi
    ''' </summary>
    Public Enum enReadGroup
        ''' <summary>
        ''' Estrazione gruppi effettuata correttamente
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono gruppi
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: dati in ingresso non validi
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Errore: caricare prima un progetto
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum


    ''' <summary>
    ''' Tipo di retrive device catalogue detail
    ''' </summary>
    Public Enum enRetriveDeviceCatalogueDetail
        ''' <summary>
        ''' Leggi dettaglio device catalogo effettuata correttamente
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono device
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di retrive device catalogue
    ''' </summary>
    Public Enum enRetriveDeviceCatalogue
        ''' <summary>
        ''' Leggi device catalogo effettuata correttamente
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono device
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di retrive device catalogue pic
    ''' </summary>
    Public Enum enRetriveDeviceCataloguePic
        ''' <summary>
        ''' Leggi device catalogo pic effettuata correttamente
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono device
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di retrive device catalogue no gw
    ''' </summary>
    Public Enum enRetriveDeviceCatalogueNoGw
        ''' <summary>
        ''' No gateway devices caricati correttamente
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' No gateway devices non trovati
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di retrive device catalogue
    ''' </summary>
    Public Enum enRetriveDeviceCatalogueID
        ''' <summary>
        ''' Leggi device catalogo effettuata correttamente
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGeneralError] = -1
        ''' <summary>
        ''' Non ci sono device
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di retrive device catalogue conf
    ''' </summary>
    Public Enum enRetriveDeviceCatalogueConf
        ''' <summary>
        ''' Leggi configurazione device a catalogo effettuata correttamente
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun device trovato
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizilizzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di retrive device catalogue detail
    ''' </summary>
    Public Enum enRetriveDeviceCatalogueDetailNoGw
        ''' <summary>
        ''' Leggi dettaglio device catalogo senza Gateway effettuata correttamente
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono device
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di retrive listAllowedSystems 
    ''' </summary>
    Public Enum enListAllowedSystem4Bus
        ''' <summary>
        ''' Leggi lista di system associabili ad un BTBus
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono system associabili a questo bus
        ''' </summary>
        [enNoData] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore durante l'estrazione dei dati via SQL
        ''' </summary>
        [enDbDataError] = -4
        ''' <summary>
        ''' Errore: caricare prima un progetto
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Nessun system trovato
        ''' </summary>
        [enNoSystemFound] = -6
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Result codes for listing the keyObjects allowed for a device. 0 is the only success
    ''' value. -1 is a generic error, -2 means nothing found, -3 means the library is not
    ''' initialised, and -100 means busy. There is no project-not-initialised member here,
    ''' unlike the project-level list enums, where that code is -5.
    ''' </summary>
    Public Enum enRetriveListAllowedKeyObject4Device
        ''' <summary>
        ''' Leggi keyObject associabili ad un device nella configurazione TopologyConf
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun keyObject trovato nella configurazione topologica
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Result codes for the keyObjects allowed for a VirginKeyO. The members and values match
    ''' enRetriveListAllowedKeyObject4Device one for one: 0, -1, -2, -3 and -100. A result can
    ''' be moved between the two types by cast only while they stay identical.
    ''' </summary>
    Public Enum enRetriveListAllowedKeyObject4VirginKeyO
        ''' <summary>
        ''' Leggi keyObject associabili ad un device nella configurazione TopologyConf
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun keyObject trovato nella configurazione topologica
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di retrive device catalogue detail
    ''' </summary>
    Public Enum enRetriveListAllowedVirginKeyObject4Device
        ''' <summary>
        ''' Leggitutti i keyobject virgin collegabili al Device
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun keyObject trovato nella configurazione topologica
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum


    ''' <summary>
    ''' Tipo di retrive keyobject catalogue
    ''' </summary>
    Public Enum enRetriveKeyobjectCatalogue
        ''' <summary>
        ''' Leggi keyobject catalogo effettuata correttamente
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono keyobject
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di retrive keyobject catalogue detail
    ''' </summary>
    Public Enum enRetriveKeyobjectCatalogueDetail
        ''' <summary>
        ''' Leggi dettaglio keyobject catalogo effettuata correttamente
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono keyobject
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di retrive systems catalogue 
    ''' </summary>
    Public Enum enRetriveListSystems
        ''' <summary>
        ''' Leggi system catalogo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono system associabili a questo bus
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum
    ''' <summary>
    ''' Tipo di retrive systems a catalogo by device id
    ''' </summary>
    Public Enum enRetriveListSystemsByDevice
        ''' <summary>
        ''' retrive lista system per device a catalogo (by id)
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono system associabili a questo bus
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum
    ''' <summary>
    ''' Tipo di retrive systems possibili by KeyO
    ''' </summary>
    Public Enum enRetriveListSystemsByKeyo
        ''' <summary>
        ''' retrive lista system per device a catalogo (by id)
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono system associabili a questo bus
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di retrive BusesByKeyO 
    ''' </summary>
    Public Enum enRetriveListBussesByKeyo
        ''' <summary>
        ''' retrive BusesByKeyO 
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Bus selezionato non trovata
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di retrive BusesByDevice 
    ''' </summary>
    Public Enum enRetriveListBussesByDevice
        ''' <summary>
        ''' retrive BusesByDevice 
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Bus selezionato non trovata
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di retrive keyobject catalogue detail
    ''' </summary>
    Public Enum enRetriveListDevicesCatalogue
        ''' <summary>
        ''' Leggi device catalogo effettuata correttamente
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono device
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di retrive BusesByDevice 
    ''' </summary>
    Public Enum enRetriveListBusCatalogue
        ''' <summary>
        ''' retrive BusesByDevice 
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Lista Bus vuota
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di exportMHZ 
    ''' </summary>
    Public Enum enExportMHZ
        ''' <summary>
        ''' Nessun errore
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Il file non è stato trovato
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore durante la generazione del file L3
        ''' </summary>
        [enErrorDuringExportL3] = -4
        ''' <summary>
        ''' Errore: caricare un progetto prima
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Errore durante la generazione del file L2
        ''' </summary>
        [enErrorDuringExportL2] = -6
        ''' <summary>
        ''' Errore durante la generazione del file MHZ
        ''' </summary>
        [enErrorDuringMHZFile] = -7
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di exportMHZASYNC 
    ''' </summary>
    Public Enum enExportMHZAsync
        ''' <summary>
        ''' Nessun errore
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Il file non è stato trovato
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore durante la generazione del file L3
        ''' </summary>
        [enErrorDuringExportL3] = -4
        ''' <summary>
        ''' Errore: caricare un progetto prima
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Errore durante la generazione del file L2
        ''' </summary>
        [enErrorDuringExportL2] = -6
        ''' <summary>
        ''' Errore durante la generazione del file MHZ
        ''' </summary>
        [enErrorDuringMHZFile] = -7
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di InsertMHZ 
    ''' </summary>
    Public Enum enInsertMHZAsync
        ''' <summary>
        ''' Nessun errore
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Il file non è stato trovato
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: file dtd non trovato
        ''' </summary>
        [enFileDTDnotFound] = -4
        ''' <summary>
        ''' Errore: File MHZ non trovato
        ''' </summary>
        [enMHZNotFound] = -5
        ''' <summary>
        ''' Errore: dpa file MHZ non valido
        ''' </summary>
        [enMHZNotValid] = -6
        ''' <summary>
        ''' Non ci sono dati buoni e dati legacy
        ''' </summary>
        [enErrorInL3File] = -7
        ''' <summary>
        ''' Non ci sono dati buoni e dati legacy
        ''' </summary>
        [enErrorInL2File] = -8
        ''' <summary>
        ''' Non ci sono dati buoni e dati legacy
        ''' </summary>
        [enNoDataImported] = -9
        ''' <summary>
        ''' Errore:I file xml non sono validi
        ''' </summary>
        [enErrorXMLNotValid] = -10
        ''' <summary>
        ''' Errore: Errore nella signature del file
        ''' </summary>
        [enErrorSignature] = -11
        ''' <summary>
        ''' Attenzione: Lingua non corrispondente a quella del progetto
        ''' </summary>
        [enNoErrorWithWarning] = -12
        ''' <summary>
        ''' Errore: progetto non inizializzato
        ''' </summary>
        [enProjectNotinitialise] = -13
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di Import MHZ 
    ''' </summary>
    Public Enum enImportMHZ
        ''' <summary>
        ''' Nessun errore
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Il file non è stato trovato
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: file dtd non trovato
        ''' </summary>
        [enFileDTDnotFound] = -4
        ''' <summary>
        ''' Errore: File MHZ non trovato
        ''' </summary>
        [enMHZNotFound] = -5
        ''' <summary>
        ''' Errore: dpa file MHZ non valido
        ''' </summary>
        [enMHZNotValid] = -6
        ''' <summary>
        ''' Non ci sono dati buoni e dati legacy
        ''' </summary>
        [enErrorInL3File] = -7
        ''' <summary>
        ''' Non ci sono dati buoni e dati legacy
        ''' </summary>
        [enErrorInL2File] = -8
        ''' <summary>
        ''' Non ci sono dati buoni e dati legacy
        ''' </summary>
        [enNoDataImported] = -9
        ''' <summary>
        ''' Errore:I file xml non sono validi
        ''' </summary>
        [enErrorXMLNotValid] = -10
        ''' <summary>
        ''' Errore: Errore nella signature del file
        ''' </summary>
        [enErrorSignature] = -11
        ''' <summary>
        ''' Attenzione: Lingua non corrispondente a quella del progetto
        ''' </summary>
        [enNoErrorWithWarning] = -12
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di Import MHZ asincrono
    ''' </summary>
    Public Enum enImportMHZAsync
        ''' <summary>
        ''' Nessun errore
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Il file non è stato trovato
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: file dtd non trovato
        ''' </summary>
        [enFileDTDnotFound] = -4
        ''' <summary>
        ''' Errore: File MHZ non trovato
        ''' </summary>
        [enMHZNotFound] = -5
        ''' <summary>
        ''' Errore: file MHZ non valido
        ''' </summary>
        [enMHZNotValid] = -6
        ''' <summary>
        ''' Errore nel file L3
        ''' </summary>
        [enErrorInL3File] = -7
        ''' <summary>
        ''' Errore nel file L2
        ''' </summary>
        [enErrorInL2File] = -8
        ''' <summary>
        ''' Nessun dato importato
        ''' </summary>
        [enNoDataImported] = -9
        ''' <summary>
        ''' Errore:I file xml non sono validi
        ''' </summary>
        [enErrorXMLNotValid] = -10
        ''' <summary>
        ''' Errore: Errore nella signature del file
        ''' </summary>
        [enErrorSignature] = -11
        ''' <summary>
        ''' Attenzione: Lingua non corrispondente a quella del progetto
        ''' </summary>
        [enNoErrorWithWarning] = -12
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di lettura dettaglio keyObject
    ''' </summary>
    Public Enum enReadKeyObjectDetail
        ''' <summary>
        ''' Legge lo stato diagnostico di un controllo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun keyObject trovato
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: img di input non valida
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Errore: caricare prima un progetto
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di error history
    ''' </summary>
    Public Enum enResultErrorHistory
        ''' <summary>
        ''' Caricamento avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono errori in cache
        ''' </summary>
        [enNoData] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore durante l'estrazione dei dati via SQL
        ''' </summary>
        [enDbDataError] = -4
        ''' <summary>
        ''' Errore: caricare prima un progetto
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di retrive ListBus
    ''' </summary>
    Public Enum enListBus
        ''' <summary>
        ''' Lettura bus avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono Bus
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: caricare prima un progetto
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di retrive ListBus
    ''' </summary>
    Public Enum enListBusByBus
        ''' <summary>
        ''' retrive gateway BusesByDevice avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono Bus
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: caricare prima un progetto
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' tipo di lista bus possibili in uscita da un determinato tipo di interfaccia
    ''' </summary>
    Public Enum enListBusOutByInterface
        ''' <summary>
        ''' Lista bus in uscita da un determinato tipo di interfaccia avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono bus disponibili ad uscire con questo tipo di interfaccia
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: ko nullo
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Errore: progetto non inizializzato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Errore: ko non valido
        ''' </summary>
        [enKeyObjectNotValid] = -6
        ''' <summary>
        ''' Errore: Non ci sono bus disponibili ad uscire con questo tipo di interfaccia
        ''' </summary>
        [enNoBusAvailable] = -7
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Result codes with the same members and values as enListBusOutByInterface, from 0 down to
    ''' -7, plus -100. The types are distinct, so under Option Strict On moving a result from
    ''' one to the other needs an explicit cast. The cast keeps the number, not the name, so any
    ''' value added to one must be added with the same number to the other.
    ''' </summary>
    Public Enum enListAllowBusOutByInterface
        ''' <summary>
        ''' Lista bus in uscita da un determinato tipo di interfaccia avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono bus disponibili ad uscire con questo tipo di interfaccia
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: ko nullo
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Errore: progetto non inizializzato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Errore: ko non valido
        ''' </summary>
        [enKeyObjectNotValid] = -6
        ''' <summary>
        ''' Errore: Non ci sono bus disponibili ad uscire con questo tipo di interfaccia
        ''' </summary>
        [enNoBusAvailable] = -7
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' tipo di lista bus possibili in uscita da un determinato tipo di interfaccia
    ''' </summary>
    Public Enum enListBusByGateway
        ''' <summary>
        ''' Creazione lista bus appartenenti ad un gateway avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono bus disponibili ad uscire con questo tipo di interfaccia
        ''' </summary>
        [enNoData] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: ko nullo
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Errore: progetto non inizializzato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Errore: Errore dictionary non valido
        ''' </summary>
        [enDictionaryError] = -6
        ''' <summary>
        ''' Errore: durante l'estrazione dei dati
        ''' </summary>
        [enDbDataError] = -7
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' tipo di mappatura tra bus e keyobject in uscita da un determinato tipo di interfaccia
    ''' </summary>
    Public Enum enMapLogicbusByKeyoInterface
        ''' <summary>
        ''' Creazione lista bus in uscita da un determinato tipo di KO avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono bus disponibili ad uscire con questo tipo di interfaccia
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: progetto non inizializzato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum


    ''' <summary>
    ''' Tipo di confronto tra dispositivi
    ''' </summary>
    Public Enum enDeviceCompare
        ''' <summary>
        ''' Zero is the only success value of this comparison. Every other member is negative,
        ''' so a check for equality with enNoError is the exact success test.
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Generic failure, -1, the same number used for a generic error in the other result
        ''' enums of this class.
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' -2, the no-data code, in line with the other enums here.
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' -3, library not initialised, the same number as in the other enums of this class.
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Here project-not-initialised is -4. In most other enums of this class it is -5, in
        ''' enLoadProject and enCloseProject it is -7, and in enInsertMHZAsync it is -13. A raw
        ''' number therefore cannot be read without knowing which enum produced it. Do not cast
        ''' between this type and another result enum.
        ''' </summary>
        [enProjectNotinitialise] = -4
        ''' <summary>
        ''' -5 here means device not found. The same number means project not initialised in
        ''' most other enums of this class, a second reason never to convert between them by
        ''' number.
        ''' </summary>
        [enDevicenotFound] = -5
        ''' <summary>
        ''' -6, raised for an input class the comparison does not accept.
        ''' </summary>
        [enInputClassNotValid] = -6
        ''' <summary>
        ''' -7, for an ID that is not valid or is null.
        ''' </summary>
        [enIDnotValidorNull] = -7
        ''' <summary>
        ''' -8 through -11 each report a different kind of mismatch between the compared
        ''' devices. Keep them distinct so a caller can tell which part differed.
        ''' </summary>
        [enIDNoMatch] = -8
        ''' <summary>
        ''' -9, mismatch of configuration type.
        ''' </summary>
        [enConfigurationTypeNoMatch] = -9
        ''' <summary>
        ''' -10, mismatch of the keyObject list.
        ''' </summary>
        [enKeyObjectListNoMatch] = -10
        ''' <summary>
        ''' -11, mismatch in some configurator.
        ''' </summary>
        [enSomeConfiguratorNoMatch] = -11
        ''' <summary>
        ''' The name marks this as a warning, yet the value is negative like the errors. A
        ''' caller that treats every negative value as failure will also reject this case.
        ''' Compare against the member by name when a warning should still count as a match.
        ''' </summary>
        [enWarningBrandLineNoMatch] = -12
        ''' <summary>
        ''' -100 is the busy code in every result enum of this class that has one. Set well
        ''' apart from the small negative codes, it lets -12, -13 and lower be added without
        ''' reaching it. Keep new codes clear of -100 so busy stays distinguishable everywhere.
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di Lista room
    ''' </summary>
    Public Enum enListRoom
        ''' <summary>
        ''' Creazione lista room avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Non ci sono room tra i dati caricati
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore: caricare prima un progetto
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di Creazione Room
    ''' </summary>
    Public Enum enNewRoom
        ''' <summary>
        ''' Creazione room effettuata con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessuna Room predefinita
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore durante l'inserimento della room
        ''' </summary>
        [enErrorDuringInsert] = -4
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di cancellazione room
    ''' </summary>
    Public Enum enDeleteRoom
        ''' <summary>
        ''' cancellazione avvenuta correttamente
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessuna Room da cancellare
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore inserimento dati non valido
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Room fissa, non cancellabile
        ''' </summary>
        [enRoomFixed] = -6
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum


    ''' <summary>
    ''' Tipo di cancellazione box
    ''' </summary>
    Public Enum enDeleteBox
        ''' <summary>
        ''' cancellazione avvenuta correttamente
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun Box da cancellare
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore inserimento dati non valido
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di creazione Box
    ''' </summary>
    Public Enum enNewBox
        ''' <summary>
        ''' Creazione Box avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun Box predefinito
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore durante l'inserimento del Box
        ''' </summary>
        [enErrorDuringInsert] = -4
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di cancellazione bus
    ''' </summary>
    Public Enum enDeleteBus
        ''' <summary>
        ''' cancellazione avvenuta correttamente
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun Bus da cancellare
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore inserimento dati non valido
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di cancellazione Device
    ''' </summary>
    Public Enum enDeleteDevice
        ''' <summary>
        ''' cancellazione avvenuta correttamente
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun Device da cancellare
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore inserimento dati non valido
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum


    ''' <summary>
    ''' Tipo di cancellazione System
    ''' </summary>
    Public Enum enDeleteSystem
        ''' <summary>
        ''' cancellazione avvenuta correttamente
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun System da cancellare
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore inserimento dati non valido
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di creazione Bus
    ''' </summary>
    Public Enum enNewBus
        ''' <summary>
        ''' Creazione Bus avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun Bus predefinito
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore durante l'inserimento del Bus
        ''' </summary>
        [enErrorDuringInsert] = -4
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di creazione New System
    ''' </summary>
    Public Enum enNewSystem
        ''' <summary>
        ''' Creazione New System avvenuta con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun New System predefinito
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Errore durante l'inserimento del New System
        ''' </summary>
        [enErrorDuringInsert] = -4
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' New System non compatibile
        ''' </summary>
        [enSystemNotCompatible] = -6
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di lettura box
    ''' </summary>
    Public Enum enReadBox
        ''' <summary>
        ''' lettura box riuscita con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun Box 
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di lettura Bus
    ''' </summary>
    Public Enum enReadBus
        ''' <summary>
        ''' lettura Bus riuscita con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun Bus 
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di lettura Collection
    ''' </summary>
    Public Enum enReadCollection
        ''' <summary>
        ''' lettura Collection riuscita con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun Collection 
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
    End Enum

    ''' <summary>
    ''' Tipo di lettura Room
    ''' </summary>
    Public Enum enReadRoom
        ''' <summary>
        ''' lettura Room riuscita con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun Room 
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di lettura systems
    ''' </summary>
    Public Enum enReadSystem
        ''' <summary>
        ''' lettura systems riuscita con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun system 
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di lettura detail device TO
    ''' </summary>
    Public Enum enReadDeviceDetail
        ''' <summary>
        ''' lettura detail Device riuscita con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun Device 
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' lettura detail Device complesso
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di lettura detail device TO
    ''' </summary>
    Public Enum enEvaluateDeviceVirtToAdvConf
        ''' <summary>
        ''' lettura detail Device riuscita con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun Device 
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' lettura detail Device complesso
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' Il device non è in una configurazione virtuale
        ''' </summary>
        [enDeviceNotInVirtConf] = -6
        ''' <summary>
        ''' Errore durante l'estrazione dei dati dal DB
        ''' </summary>
        [enDataBaseDataError] = -7
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di lettura detail device TO
    ''' </summary>
    Public Enum enEvaluateDeviceAdvToAdvConf
        ''' <summary>
        ''' lettura detail Device riuscita con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun Device 
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' lettura detail Device complesso
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' lettura detail device a Conf adv da device adv complesso ma che non è in conf adv
        ''' </summary>
        [enDeviceNotInAdvConf] = -6
        ''' <summary>
        ''' lettura fallita del device
        ''' </summary>
        [enDeviceNotFound] = -7
        ''' <summary>
        ''' Errore durante l'estrazione dei dati dal DB
        ''' </summary>
        [enDataBaseDataError] = -8
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum

    ''' <summary>
    ''' Tipo di lettura detail device TO
    ''' </summary>
    Public Enum enEvaluateKeyObjectToHiddenConf
        ''' <summary>
        ''' lettura detail Device riuscita con successo
        ''' </summary>
        [enNoError] = 0
        ''' <summary>
        ''' Errore generico
        ''' </summary>
        [enGenericError] = -1
        ''' <summary>
        ''' Nessun Device 
        ''' </summary>
        [enNodata] = -2
        ''' <summary>
        ''' Libreria non inizializzata(ancora non può essere chiamata da ConnectorInterface,
        ''' quindi per ora è settata a false a priori)
        ''' </summary>
        [enLibNotInit] = -3
        ''' <summary>
        ''' lettura detail Device complesso
        ''' </summary>
        [enDataInputError] = -4
        ''' <summary>
        ''' Pj non caricato
        ''' </summary>
        [enProjectNotinitialise] = -5
        ''' <summary>
        ''' lettura detail device a Conf adv da device adv complesso ma che non è in conf adv
        ''' </summary>
        [enDeviceNotInVirtConf] = -6
        ''' <summary>
        ''' Errore durante l'estrazione dei dati dal DB
        ''' </summary>
        [enDataBaseDataError] = -7
        ''' <summary>
        ''' Dll Busy
        ''' </summary>
        [enBusy] = -100
        NoError = enNoError
    End Enum
#End Region

End Class
