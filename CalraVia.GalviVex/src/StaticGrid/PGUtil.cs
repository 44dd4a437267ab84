/*
 * For each property id in pg.IdList, finds the mapped parameter in the model, fetches the image
 * list named by its content and assigns it with 16x16 images. Each id needs a parameter mapping, a
 * model parameter and a grid row, because results are used without null checks.
 */
using VisualHint.SmartPropertyGrid;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;

namespace CalraVia.GalviVex.StaticGrid
{
	/// <summary>
	/// Description of PGUtil.
	/// </summary>
	class PGUtil
	{
		#region IMAGES
		internal static void SetPropertyImgList(PGParametersManager pg, PGImagesContainer imgContainer, Entities model)
		{
			foreach (int idProperty in pg.IdList) {
				string idParameter = pg.GetIdParameter(idProperty);
				PropertyEnumerator pEnum = pg.FindProperty(idProperty);
				Parameter par = model.GetParameter(idParameter);
				System.Windows.Forms.ImageList imgList = imgContainer.GetImageList(par.Content.IdImgList);
				pEnum.Property.Value.ImageList = imgList;
				pEnum.Property.Value.ImageSize = new System.Drawing.Size(16, 16);
			}
		}
		#endregion
	}
}
