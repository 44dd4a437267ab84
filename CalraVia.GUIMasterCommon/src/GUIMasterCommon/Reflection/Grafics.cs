/*
 * Holds one component's display settings: anchorage, size, title, and whether it can float, pin or
 * close, starts pinned, or gets its own group. Component.ParseComponent builds it from the
 * component's grafics node and passes the component name as the key. The other constructor takes
 * the values directly. Nothing changes after construction; the properties only return the fields.
 */
using System;
using System.Globalization;
using System.Xml;

namespace CalraVia.GUIMasterCommon.Reflection
{
    public class Grafics
    {
        private readonly Anchorages _anchorage;
        private readonly double _size;
        private const string _anchorageSubLeaf = "anchorage";
        private const string _titleSubLeaf = "title";
        private const string _sizeSubLeaf = "size";
        private readonly string _title = string.Empty;
        /// <summary>
        /// Set from the caller's key; ParseComponent passes the component's name attribute.
        /// </summary>
        private readonly string _gmcKey;

        private const string _canFloatSubLeaf = "canFloat";
        private const string _canPinSubLeaf = "canPin";
        private const string _canCloseSubLeaf = "canClose";
        private const string _isPinnedSubLeaf = "isPinned";
        private const string _ownGroupSubLeaf = "ownGroup";

        #region properties

        /// <summary>
        /// Each of these four stays true unless its leaf sets it, while _ownGroup stays false.
        /// </summary>
        private readonly bool _canFloat = true;
        private readonly bool _canPin = true;
        private readonly bool _canClose = true;
        private readonly bool _isPinned = true;
        private readonly bool _ownGroup;


        public Anchorages Anchorage
        {
            get { return _anchorage; }
        }

        public string Title
        {
            get { return _title; }
        }

        public double Size
        {
            get { return _size; }
        }

        public string GMCKey
        {
            get { return this._gmcKey; }
        }

        public bool CanFloat
        {
            get
            {
                return this._canFloat;
            }
        }

        public bool CanPin
        {
            get
            {
                return this._canPin;
            }
        }

        public bool CanClose
        {
            get
            {
                return this._canClose;
            }
        }

        public bool IsPinned
        {
            get
            {
                return this._isPinned;
            }
        }

        public bool OwnGroup
        {
            get
            {
                return this._ownGroup;
            }
        }

        #endregion

        /// <summary>
        /// Reads no XML, so the four flags stay true and OwnGroup stays false.
        /// </summary>
        public Grafics(string gmcKey, Anchorages anchorage, string title, double size)
        {
            this._anchorage = anchorage;
            this._title = title;
            this._size = size;
            this._gmcKey = gmcKey;
        }

        /// <summary>
        /// The anchorage text is matched to Anchorages ignoring case. A missing anchorage node or
        /// an unknown name throws, and ParseComponent turns that into ComponentsNodeNotValid.
        /// </summary>
        public Grafics(string gmcKey, XmlNode graficsNode)
        {
            _anchorage = (Anchorages)Enum.Parse(typeof(Anchorages), graficsNode.SelectSingleNode(_anchorageSubLeaf).InnerText, true);

            // For Center, no size or flag leaves are read even if present, so Size stays 0 and the
            // flags keep their defaults.
            if (Anchorage != Anchorages.Center)
            {
                // The size leaf is required here; invariant culture makes '.' the decimal
                // separator under any locale.
                _size = double.Parse(graficsNode.SelectSingleNode(_sizeSubLeaf).InnerText, CultureInfo.InvariantCulture);

                // A flag leaf overrides its default only when present; bool.Parse takes true or
                // false in any case, and text such as 1 throws.
                if (graficsNode.SelectSingleNode(_canFloatSubLeaf) != null)
                {
                    this._canFloat = bool.Parse(graficsNode.SelectSingleNode(_canFloatSubLeaf).InnerText);
                }
                if (graficsNode.SelectSingleNode(_canPinSubLeaf) != null)
                {
                    this._canPin = bool.Parse(graficsNode.SelectSingleNode(_canPinSubLeaf).InnerText);
                }
                if (graficsNode.SelectSingleNode(_canCloseSubLeaf) != null)
                {
                    this._canClose = bool.Parse(graficsNode.SelectSingleNode(_canCloseSubLeaf).InnerText);
                }
                if (graficsNode.SelectSingleNode(_isPinnedSubLeaf) != null)
                {
                    this._isPinned = bool.Parse(graficsNode.SelectSingleNode(_isPinnedSubLeaf).InnerText);
                }
                if (graficsNode.SelectSingleNode(_ownGroupSubLeaf) != null)
                {
                    this._ownGroup = bool.Parse(graficsNode.SelectSingleNode(_ownGroupSubLeaf).InnerText);
                }
            }
            // The title is read for every anchorage, Center included; without the leaf it stays
            // empty.
            if (graficsNode.SelectSingleNode(_titleSubLeaf) != null)
            {
                _title = graficsNode.SelectSingleNode(_titleSubLeaf).InnerText;
            }
            _gmcKey = gmcKey;
        }
    }
}
