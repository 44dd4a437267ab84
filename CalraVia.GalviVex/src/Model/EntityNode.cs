using System;

namespace CalraVia.GalviVex.Model
{
	/// <summary>
	/// Classe usata per la creazione del nuovo albero delle entità
	/// </summary>
	class EntityNode : IEquatable<EntityNode>
	{
		#region Proprietà
		/// <summary>
		/// Proprietà che rappresenta l'Id dell'entità corrente
		/// </summary>
		internal string EntityId { get; set; }

		/// <summary>
		/// Proprietà che rappresenta l'Id dell'entità padre
		/// </summary>
		internal string FatherNodeId { get; set; }
		#endregion

		#region Public methods

		public override bool Equals(object obj)
		{
			EntityNode p = obj as EntityNode;
			if (p == null) return false;
			return p.EntityId.Equals(this.EntityId) && p.FatherNodeId.Equals(this.FatherNodeId);
		}

		public override int GetHashCode()
		{
			return this.EntityId.GetHashCode();
		}

		#endregion

		#region IEquatable<EntityNode> Members

		public bool Equals(EntityNode other)
		{
			return this.EntityId == other.EntityId && this.FatherNodeId == other.FatherNodeId;
		}

		#endregion
	}
}
