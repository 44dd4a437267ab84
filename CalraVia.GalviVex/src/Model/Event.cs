using System;
using System.Collections.Generic;
using CalraVia.Core.Misc;
using CalraVia.GalviVex.Managers;
using CalraVia.Core.XML;
using System.Xml;
using CalraVia.GalviVex.Parser;

namespace CalraVia.GalviVex.Model
{
	/// <summary>
	/// Classe che rappresenta un'evento sui parametri
	/// </summary>
	class Event
	{
		/// <summary>
		/// La variabile contiene il valore massimo di ricorsione primadi uscire dalla macchina a stati degli eventi
		/// </summary>
		internal static int MaxCycle = 50;

		/// <summary>
		/// <para>  Valore trattato come la parola chiave none per gli eventi che non hanno                 </para>
		/// <para>  ne qualsiasi target ne alcun valore da settare per il target                           </para>
		/// <para> i target sono semplicemente le pagine dell'albero delle entita                          </para>
		/// <para> le chiamate di cambio pagina sono eventi value based.                                   </para>
		/// </summary>
		internal const string ValueUndefined = "^^undefined^^";

		internal Event()
		{
			this.Id = string.Empty;
			this.Priority = -1;
			this.Origins = new List<EventOrigin>();
			this.Target = string.Empty;
			this.OnlyOnInit = EventStart.Undefined;
			this.EntityID = string.Empty;
			this.TargetValue = string.Empty;
			this.Type = EventTypes.undefined;
			this.Recursive = true;
			this.IsCloned = false;
			this.TemplateId = string.Empty;
			this.MasterNid = string.Empty;
		}

		#region Proprietà
		/// <summary>
		/// Proprietà che contiene l'id dell'evento
		/// </summary>
		internal string Id { get; set; }

		/// <summary>
		/// Proprietà che rappresenta la priorità di un'evento, maggiore è il numero maggiore sarà la priorità di gestione
		/// </summary>
		internal int Priority { get; set; }

		/// <summary>
		/// Proprietà che rappresenta il target dell'evento
		/// </summary>
		internal string Target { get; set; }

		/// <summary>
		/// Proprietà che rappresenta il valore da impostare sulla destinazione
		/// </summary>
		internal string TargetValue { get; set; }

		/// <summary>
		/// Proprietà che rappresenta la localizzazione del valore da impostare sulla destinazione
		/// </summary>
		internal bool TargetLocalize { get; set; }
	
		/// <summary>
		/// Proprietà che rappresenta il tipo dell'evento
		/// </summary>
		internal EventTypes Type { get; set; }

		/// <summary>
		/// Proprietà che rappresenta il tipo di evento (on init o a runtime)
		/// </summary>
		internal EventStart OnlyOnInit { get; set; }

		/// <summary>
		/// Proprietà utilizzata per dire se l'evento verrà richiamato anche negli eventuali figli o fratelli della destinazione
		/// </summary>
		internal bool Recursive { get; set; }

		/// <summary>
		/// Proprietà che rappresenta l'id dell'entità cui l'evento fa riferimento
		/// </summary>
		internal string EntityID { get; set; }

		/// <summary>
		/// Proprietà che definisce il nodo ChangeContent
		/// </summary>
		internal XmlNode ChangeContentNode { get; set; }

		/// <summary>
		/// Proprietà che mi dice se l'evento è stato già clonato
		/// </summary>
		internal bool IsCloned { get; set; }

		/// <summary>
		/// Proprietà che contiene il cid di lavoro del template
		/// </summary>
		internal string TemplateId { get; set; }

		/// <summary>
		/// Proprietà che restituisce l'istanza del template del target dell'evento
		/// </summary>
		internal string TemplateInstanceId { get; set; }

		/// <summary>
		/// Contiene il master nid dell'entità a cui appartiene l'evento.
		/// Viene settato solo in fase di clonazione
		/// </summary>
		internal string MasterNid { get; set; }

		/// <summary>
		/// Proprietà che rappresenta la sorgente dell'evento
		/// </summary>
		internal List<EventOrigin> Origins { get; set; }

		/// <summary>
		/// Proprietà per la verifica degli eventi
		/// </summary>
		internal string ConditionValue { get { return this.Origins[0].ConditionValue; } }

		/// <summary>
		/// Proprietà per la verifica degli eventi
		/// </summary>
		internal ConditionOperator CondOperator { get { return this.Origins[0].ConditionOp; } }
		#endregion

		#region Pubblici

		public bool RunOnInit()
		{
			return ((this.OnlyOnInit & EventStart.OnInit) == EventStart.OnInit);			
		}

		public bool RunOnRuntime()
		{
			return ((this.OnlyOnInit & EventStart.Runtime) == EventStart.Runtime);			
		}

		#endregion

		#region Privati

		private bool SomethingClonedOnParEvent(Dictionary<string, string> oldPidNewPid)
		{
			if (oldPidNewPid.ContainsKey(this.Target))
				return true;

      string keyBrackket;

      foreach (EventOrigin origin in Origins)
      {
        if (origin.SomethingClonedOnParEvent(oldPidNewPid))
          return true;
      }
      
      foreach (KeyValuePair<string, string> source in oldPidNewPid)
			{
        if (this.TargetValue != null)
        {
          if (this.TargetValue.Equals(source.Key))
            return true;

          keyBrackket = string.Format("[{0}]", source.Key);

          if (this.TargetValue.Contains(keyBrackket))
            return true;
        }
			}
			return false;
		}

		private string GetClonedTargetParEvent(Dictionary<string, string> oldPidNewPid)
		{
			string newParTarget = Node.GetClonedExpression(this.Target, oldPidNewPid, true);
			return newParTarget;
		}

		private string GetClonedTargetValueParEvent(Dictionary<string, string> oldPidNewPid)
		{
			string newTargetValue = Node.GetClonedExpression(this.TargetValue, oldPidNewPid, false);
			return newTargetValue;
		}

		/// <summary>
		/// Metodo di utilità per la clonazione dell'id del template dell'evento
		/// </summary>
		/// <param name="oldTemplateIdNewTemplateId"></param>
		/// <returns></returns>
		private string GetClonedTemplateId(Dictionary<string, string> oldTemplateIdNewTemplateId)
		{
			string newTargetValue = Node.GetClonedExpression(this.TemplateId, oldTemplateIdNewTemplateId, true);
			return newTargetValue;
		}
		#endregion

		/// <summary>
		/// Metodo per la clonazione di un evento con i valori dei pid origine target clonati
		/// </summary>
		/// <param name="oldPidNewPid"></param>
		/// <returns></returns>
		internal Event Clone(string masterNid, Dictionary<string, string> oldPidNewPid, 
                        	Dictionary<string, string> oldEntityIdNewEntityId,
                          Dictionary<string, string> oldTemplateIdNewTemplateId)
		{
			if (this.IsCloned)
				return null;

			if (string.IsNullOrEmpty(this.EntityID))
			{
				bool clonedOnParEvent = false;

				clonedOnParEvent = this.SomethingClonedOnParEvent(oldPidNewPid);
				
				if (clonedOnParEvent)
				{
					Event newEv = new Event()
					{
						Type = this.Type,
						ChangeContentNode = this.ChangeContentNode,
						EntityID = this.EntityID,
						Id = this.Id,
						OnlyOnInit = this.OnlyOnInit,
						Priority = this.Priority,
						Recursive = this.Recursive,
						Target = this.GetClonedTargetParEvent(oldPidNewPid),
						TargetLocalize = this.TargetLocalize,
						TargetValue = this.GetClonedTargetValueParEvent(oldPidNewPid),
            IsCloned = true,
						MasterNid = masterNid,
						TemplateInstanceId = this.GetClonedTemplateId(oldTemplateIdNewTemplateId)
					};

					foreach (EventOrigin s in this.Origins)
					{
            EventOrigin newOrigin = s.Clone(oldPidNewPid, true);

            newEv.Origins.Add(newOrigin);
					}
					return newEv;
				}
			}
			else
			{
				if (oldEntityIdNewEntityId.ContainsKey(this.EntityID))
				{
					Event newEv = new Event()
					{
						Type = this.Type,
						ChangeContentNode = this.ChangeContentNode,
						EntityID = oldEntityIdNewEntityId[this.EntityID],
						Id = this.Id,
						OnlyOnInit = this.OnlyOnInit,
						Priority = this.Priority,
						Recursive = this.Recursive,
						Target = this.Target,
						TargetLocalize = this.TargetLocalize,
						TargetValue = this.TargetValue,
            IsCloned = true,
						MasterNid = masterNid,
						TemplateInstanceId = this.GetClonedTemplateId(oldTemplateIdNewTemplateId)
					};

					foreach (EventOrigin s in this.Origins)
					{
						//The last parameter is setted to false cause the origin point to an entity, we need to clone only the value (not the origin) of the condition
            EventOrigin newOrigin = s.Clone(oldPidNewPid, false);

            newEv.Origins.Add(newOrigin);
					}

					return newEv;
				}
				return null;
			}
			return null;
		}

		internal bool IsTemplateEvent()
		{
			return !string.IsNullOrEmpty(this.TemplateId);
		}

		/// <summary>
		/// <para>Metodo per la verifica della sorgente dell'eventopassato come parametro.</para>
		/// <para>Il metodo può, al bisogno informare l'utente che sta modificando un parametro </para>
		/// <para>utilizzato per un evento. Nella visualizzazione, ancora perfettibile, dell'informazione</para>
		/// <para>viene indicato l'entità aggregante dell'evento in questione</para>
		/// </summary>
		/// <param name="originParOrCol"></param>
		internal bool HasOrigin(string originParOrCol, string modifiedXmlLeaf, Entities model)
		{
			if (this.IsTemplateEvent())
				return false;

			foreach (EventOrigin origin in this.Origins)
			{
				//Cerco il parametro 
				if (origin.OriginType == E_EvOriginType.Parameter && origin.Origin == originParOrCol)
					return true;

				//Cerco il path completo di un nodo xml
				if (origin.OriginType == E_EvOriginType.Leaf && !origin.IsDynamic && origin.Origin == modifiedXmlLeaf)
					return true;

				//Cerco il path di un nodo xml oppure di una entità aggregante
				if (origin.OriginType == E_EvOriginType.Leaf && origin.IsDynamic &&
						origin.GetDynamicPath(this.TemplateInstanceId, model) == modifiedXmlLeaf && !string.IsNullOrEmpty(modifiedXmlLeaf))
					return true;
			}

			return false;
		}

		internal bool HasTargetParameter(string targetPid)
		{
			return this.Target == targetPid;
		}

		/// <summary>
		/// Verifica se le sorgenti dell'evento corrente sono settate con determinati valori
		/// </summary>
		/// <param name="model"></param>
		/// <returns></returns>
		internal bool Check(Entities model, out List<GridEntity> originEntities, string EntityRowOriginId, System.Xml.XmlDocument projectXml)
		{
			bool finalResult = false;
			originEntities = new List<GridEntity>();
			
			try
			{
				List<GridEntity> entities = new List<GridEntity>();
				
				if (!string.IsNullOrEmpty(this.EntityID))
				{
					//Determino le istanze dell'entity 
					entities = model.GetGridEntitiesByEntityTypeId(this.EntityID);

					//Se non ci sono istanze
					if (entities == null || entities.Count == 0)
					{						
						return false;
					}
				}

				//Se l'entity dell'origine degli eventi è appartenente ad
				//direttamente ad una grid, controllo se ci sono istanze
				//Se non ce ne sono interrompo la valutazione di questo evento
				//In caso contrario effettuo 
				int j = entities.Count == 0 ? 1 : entities.Count;//Fa il giro se non viene trovata nessuna istanza

				for (int index = 0; index < j; index++)
				{
					bool localResult = false;
					GridEntity s = null;
					
					if (!string.IsNullOrEmpty(this.EntityID))
					{
						s = entities[index];

						//Mette in and gli eventi di una stessa riga o gruppo di colonne e in or eventi su righe differenti
						if (!string.IsNullOrEmpty(EntityRowOriginId))
						{
							if (s.Id.ToString() != EntityRowOriginId.ToString())
							{
								continue;
							}
						}
					}

					//Scorre tutte le origini dell'evento in modo da verificarle tutte
					for (int i = 0; i < this.Origins.Count; i++)
					{
						EventOrigin item = this.Origins[i];
						bool result = false;

						//Ha senso effettuare il controllo solo se l'esecuzione 
						//dell'evento non è quella automatizzata di creazione nuovo template
						if (!this.IsTemplateEvent())
						{
							//Determina se l'evento corrente è soddisfatto
							result = item.CheckCondition(model, s, projectXml, this.Target, this.TemplateInstanceId);
						}

						//Effettua le operazione logiche sulle sorgenti degli eventi
						//In base all'operatore in and oppure in or
						if (i == 0)
						{
							localResult = result;
						}
						else
						{
							//Sequenza di operatore che può esserci tra una condizione e l'altra
							//In sequenza ci deve essere SEMPRE un operatore logico e una condizione
							E_EvOriginOperator op = this.Origins[i - 1].Operator;
							if (op == E_EvOriginOperator.And)
							{
								localResult = localResult && result;
							}
							else if (op == E_EvOriginOperator.Or)
							{
								localResult = localResult || result;
							}
						}
					}

					if (!string.IsNullOrEmpty(this.EntityID))
					{
						if (localResult)
						{
							originEntities.Add(s);
						}
					}

					//Imposto il risultato finale della serie di valutazioni
					finalResult = finalResult || localResult;
				}
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return finalResult;
		}
	}
}
