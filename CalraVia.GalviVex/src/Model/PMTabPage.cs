/*
 * Holds one tab page's id, name, display order and selected flag, and compares pages by Order for
 * sorting and by Id alone for equality.
 */
namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// This class contains all the informations about the tab page
    /// </summary>
    internal class PMTabPage
    {
        internal int Id { get; set; }

        internal string Name { get; set; }

        internal int Order { get; set; }

		internal bool Selected { get; set; }

        internal PMTabPage(int id, string name, int order)
        {
			Selected = false;
            Id = id;
            Name = name;
            Order = order;
        }

        /// <summary>
        /// Returns negative, zero or positive as tp1's Order is below, equal to or above tp2's, so
        /// Sort puts pages in ascending Order.
        /// </summary>
        internal static int CompareOnOrder(PMTabPage tp1, PMTabPage tp2)
        {
            return tp1.Order.CompareTo(tp2.Order);
        }

		public override string ToString()
		{
			return string.Format("Id={0};Name={1};Order={2};{3}", Id, Name, Order, Selected ? "Selected" : "Not Selected");
		}

        public override bool Equals(object obj)
        {
            // Any argument that is not a PMTabPage, including null, throws ArgumentException
            // rather than returning false.
            if (obj is PMTabPage)
            {
                var alarm = obj as PMTabPage;
                return alarm.Id == Id;
            }

            throw new System.ArgumentException();
        }
	}
}
