/*
 * Content for a track bar entity, adding step, bounds, a text-to-value ratio and a percentage flag
 * to the shared fields, all copied by Clone.
 */
using System;

namespace CalraVia.GalviVex.Model
{
	internal class TrackBarContent : Content
	{

        /// <summary>
        /// Passo dei valori
        /// </summary>
        public int TrackBarStep
        {
            get;
            set;
        }

        public float TrackBarTextValueRatio
        {
            get;
            set;
        }

        public int TrackBarMin
        {
            get;
            set;
        }

        public int TrackBarMax
        {
            get;
            set;
        }

        public bool TrackBarIsPercentage
        {
            get;
            set;
        }

        /// <summary>
        /// Defaults: step 1, ratio 1 and both bounds -1.
        /// </summary>
        internal TrackBarContent()
        {
            TrackBarStep = 1;
            TrackBarTextValueRatio = 1f;
            TrackBarMax = -1;
            TrackBarMin = -1;
            TrackBarTextValueRatio = 1f;
            Type = ModelEntityType.TrackBar;
        }

		override internal Content Clone()
		{
            TrackBarContent clonedContent = new TrackBarContent();
            this.CloneCommonFields(clonedContent);

            clonedContent.TrackBarIsPercentage = TrackBarIsPercentage;
            clonedContent.TrackBarMax = TrackBarMax;
            clonedContent.TrackBarMin = TrackBarMin;
            clonedContent.TrackBarStep = TrackBarStep;
            clonedContent.TrackBarTextValueRatio = TrackBarTextValueRatio;
            // Overwrites the TrackBar type set by the constructor with the source's own Type,
            // since CloneCommonFields does not copy it.
            clonedContent.Type = Type;

			return clonedContent;
		}
	}
}
