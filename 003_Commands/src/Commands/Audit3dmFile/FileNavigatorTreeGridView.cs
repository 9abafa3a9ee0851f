/*
 * Shows the entries of an audited 3dm file as a tree grid with entry, count, size and UUID
 * columns, and keeps the grid in step with an AuditViewModel. LoadFileDataStore rebuilds the whole
 * tree from the view model's entries. Each level is sorted by size, largest first, and small
 * children are folded into "Smaller items" rows according to a runtime threshold. Every row stores
 * its id as text in column 4, and GetId parses that text for every lookup. View-model events drive
 * selection, reveal and expand, dimming of rows outside a chosen subtree, batched row refreshes
 * and size-format rebuilds, and a rebuild replaces every row object, so expansion and selection
 * are saved and restored by GUID. Icons are sized, badged and faded through static caches that all
 * instances share.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.DocObjects;
using Rhino.UI;

namespace Commands.Commands.Audit3dmFile
{
    /// <summary>
    /// A Scrollable whose only content is the tree grid built by FileNavTree. ViewModel must be set
    /// before LoadFileDataStore runs, because that method reads ViewModel.AuditEntries without a
    /// null check.
    /// </summary>
    public class FileNavigatorTreeGridView : Scrollable
    {
        /// <summary>
        /// Only the ViewModel setter assigns this field, so the event subscriptions always follow
        /// the model it holds.
        /// </summary>
        AuditViewModel m_viewModel;
        /// <summary>
        /// Declared as Control, but FileNavTree only ever stores a TreeGridView here; the rest of
        /// the class casts it back with "as".
        /// </summary>
        Control m_fileNavTree;
        /// <summary>
        /// Kept so UpdateSizeColumnHeader can change its header text and the ColumnHeaderClick
        /// handler can tell a click on this column from clicks on others.
        /// </summary>
        GridColumn m_sizeColumn;
        /// <summary>
        /// Used when children are split into "Smaller items" rows. A value of zero or below folds
        /// every child the view model lists as small; a positive value folds only listed children
        /// whose size is below it.
        /// </summary>
        long m_runtimeSmallerItemsThreshold;

        /// <summary>
        /// Set on the first LoadFileDataStore call so the right-click handlers are attached only
        /// once. Later reloads keep whichever branch was chosen then, even if AuditThisDocument has
        /// since changed.
        /// </summary>
        bool m_contextMenuSetup = false;

        // Fade state. Null = no dimming; otherwise only the subtree of m_dimRootId is active.
        Guid? m_dimRootId;
        /// <summary>
        /// Holds the ids of the dim root's whole subtree, the root included. It stays null when
        /// there is no dim root or the root's row cannot be found, and null turns dimming off in
        /// both the text and icon paths.
        /// </summary>
        HashSet<Guid>? m_activeIds;
        /// <summary>
        /// Multiplies each pixel's alpha, so a fully opaque pixel (A = 1.0) becomes 0.4 and a
        /// half-transparent one (A = 0.5) becomes 0.2.
        /// </summary>
        const float DimIconOpacity = 0.4f;

        // Detail updates are queued and flushed together every 250 ms; the timer stops when idle.
        UITimer? m_detailFlushTimer;
        /// <summary>
        /// Tracks whether the timer was started, so each new detail update does not call Start
        /// again while a flush is already pending.
        /// </summary>
        bool m_detailTimerRunning;
        /// <summary>
        /// A set, so an entry reported several times within one 250 ms window is refreshed only
        /// once.
        /// </summary>
        readonly HashSet<Guid> m_pendingDetailIds = new HashSet<Guid>();

        // Table typecodes in the 3dm file.
        const uint TcodeMaterialTable = 0x10000010;
        /// <summary>
        /// These codes are compared against AuditEntry.TCODE only in GetImageForTableTCode and
        /// BuildTableTreeItem; any table code not listed falls back to the generic file icon.
        /// </summary>
        const uint TcodeLayerTable = 0x10000011;
        const uint TcodeLightTable = 0x10000012;
        const uint TcodeObjectTable = 0x10000013;
        const uint TcodeBitmapTable = 0x10000016;
        const uint TcodeUserTable = 0x10000017;
        const uint TcodeGroupTable = 0x10000018;
        const uint TcodeFontTable = 0x10000019;
        const uint TcodeDimStyleTable = 0x10000020;
        const uint TcodeInstanceDefinitionTable = 0x10000021;
        const uint TcodeHatchPatternTable = 0x10000022;
        const uint TcodeLinetypeTable = 0x10000023;
        const uint TcodeTextureMappingTable = 0x10000025;
        const uint TcodeHistoryRecordTable = 0x10000026;
        const uint TcodeSectionStyleTable = 0x10000027;
        const uint TcodeMarkupTable = 0x10000028;
        const uint TcodeLayoutTable = 0x10000029;

        /// <summary>
        /// Swapping the model moves all six event subscriptions from the old model to the new one,
        /// so this view never reacts to a model it no longer shows.
        /// </summary>
        public AuditViewModel ViewModel
        {
            get => m_viewModel;
            set
            {
                // The old model is unsubscribed first. Without this step, both the old and the new
                // model would keep driving selection and rebuilds of this tree.
                if (m_viewModel != null)
                {
                    m_viewModel.SelectedEntryChanged -= OnSelectedEntryChanged;
                    m_viewModel.ExpandChanged -= OnExpandChanged;
                    m_viewModel.RevealEntryRequested -= OnRevealEntryRequested;
                    m_viewModel.ExpandRootChanged -= OnExpandRootChanged;
                    m_viewModel.EntryDetailsUpdated -= OnEntryDetailsUpdated;
                    m_viewModel.SizeFormatChanged -= OnSizeFormatChanged;
                    // Pending ids belong to the old model's entries, so they are dropped and the
                    // timer stopped before any flush could look them up in the new model.
                    StopDetailFlushTimer();
                    m_pendingDetailIds.Clear();
                }
                m_viewModel = value;
                if (m_viewModel != null)
                {
                    m_viewModel.SelectedEntryChanged += OnSelectedEntryChanged;
                    m_viewModel.ExpandChanged += OnExpandChanged;
                    m_viewModel.RevealEntryRequested += OnRevealEntryRequested;
                    m_viewModel.ExpandRootChanged += OnExpandRootChanged;
                    m_viewModel.EntryDetailsUpdated += OnEntryDetailsUpdated;
                    m_viewModel.SizeFormatChanged += OnSizeFormatChanged;
                }
            }
        }

        /// <summary>
        /// Mirrors a selection made elsewhere into the grid. A null id leaves the current grid
        /// selection unchanged instead of clearing it.
        /// </summary>
        void OnSelectedEntryChanged(Guid? id, object source)
        {
            // This view also calls SetSelectedEntry with itself as source from its own selection
            // events, so this check stops the change from echoing back and reselecting in a loop.
            if (ReferenceEquals(source, this)) return;
            if (id.HasValue) SetSelected(id.Value);
        }

        /// <summary>
        /// An expand request opens the target row itself as well as its ancestors, while a reveal
        /// request (next line) opens only the ancestors so the target becomes visible.
        /// </summary>
        void OnExpandChanged(Guid id) => RevealAndSelect(id, expandTarget: true);

        void OnRevealEntryRequested(Guid id) => RevealAndSelect(id, expandTarget: false);

        /// <summary>
        /// Searches each top-level row for the id while recording the ancestor path, expands that
        /// path, reloads, and then selects the match. The search stops at the first top-level row
        /// that contains the id.
        /// </summary>
        void RevealAndSelect(Guid id, bool expandTarget)
        {
            // DataStore holds the single root row, which is itself a tree store, so the loop walks
            // its children; the root row is never tested as a match.
            if ((m_fileNavTree as TreeGridView)?.DataStore is not ITreeGridStore<ITreeGridItem> dataStore) return;

            for (int i = 0; i < dataStore.Count; i++)
            {
                var rootItem = dataStore[i] as TreeGridItem;
                var pathToItem = new List<TreeGridItem>();
                var targetItem = FindTreeItemWithPath(rootItem, id, pathToItem);
                if (targetItem == null) continue;

                // Expanded is set on the row objects directly, so the ReloadData call below is
                // needed before the grid shows the newly opened branches. The selection is set
                // after the reload so that it lands on a row that is visible.
                foreach (var ancestor in pathToItem) ancestor.Expanded = true;
                if (expandTarget) targetItem.Expanded = true;

                var view = (TreeGridView)m_fileNavTree;
                view.ReloadData();
                view.SelectedItem = targetItem;
                return;
            }
        }

        /// <summary>
        /// Sets the subtree that stays at full strength and fades everything else. The active set
        /// is recomputed first, then icons are swapped in the row values, then the grid is reloaded
        /// so text colors from OnCellFormatting repaint too.
        /// </summary>
        void OnExpandRootChanged(Guid? rootId)
        {
            // Treat Guid.Empty / null as "no root" so we converge on a single sentinel.
            Guid? normalized = (rootId.HasValue && rootId.Value != Guid.Empty) ? rootId : null;
            // Returns early only when dimming is already fully off and the request is also off.
            // Any other call recomputes, even when the same root is set again, because rows may
            // have changed since the last computation.
            if (normalized == m_dimRootId && m_activeIds == null && normalized == null)
                return; // no change, already no dimming

            m_dimRootId = normalized;
            RecomputeActiveIds();

            var view = m_fileNavTree as TreeGridView;
            ApplyIconDimming(view?.DataStore as TreeGridItem);
            view?.ReloadData();
        }

        /// <summary>
        /// Resets to null first, so every early return below leaves dimming off rather than using a
        /// set computed from an older tree.
        /// </summary>
        void RecomputeActiveIds()
        {
            m_activeIds = null;
            if (m_dimRootId == null) return;
            if ((m_fileNavTree as TreeGridView)?.DataStore is not TreeGridItem root) return;

            var target = FindTreeItem(root, m_dimRootId.Value);
            if (target == null) return;

            var ids = new HashSet<Guid>();
            CollectSubtreeIds(target, ids);
            m_activeIds = ids;
        }

        /// <summary>
        /// Rows whose id column does not parse, such as the root row, whose column 4 holds the text
        /// "Id", are not added to the set. The dimming checks also skip Guid.Empty, so such rows
        /// are never dimmed.
        /// </summary>
        void CollectSubtreeIds(TreeGridItem item, HashSet<Guid> ids)
        {
            if (item == null) return;
            var id = GetId(item);
            if (id != Guid.Empty) ids.Add(id);
            foreach (var child in item.Children)
                CollectSubtreeIds(child as TreeGridItem, ids);
        }

        static Eto.Drawing.Color DimTextColor => Eto.Drawing.SystemColors.DisabledText;

        /// <summary>
        /// Greys only the text of rows outside the active subtree. Icons cannot be dimmed here
        /// because they live in the row values, which is why ApplyIconDimming replaces them
        /// separately.
        /// </summary>
        void OnCellFormatting(GridCellFormatEventArgs e)
        {
            // Copied to a local so the null check and the Contains call below both see the same
            // set.
            var activeIds = m_activeIds;
            if (activeIds == null) return;
            var id = GetId(e.Item as ITreeGridItem);
            if (id != Guid.Empty && !activeIds.Contains(id))
                e.ForegroundColor = DimTextColor;
        }

        // Icons are pre-sized to IconSize. Dimming swaps in a cached copy of the icon whose
        // pixel alpha is scaled by DimIconOpacity, and swaps the normal icon back when undimmed.
        static readonly Dictionary<Eto.Drawing.Image, Eto.Drawing.Image> s_fadedByNormal = new Dictionary<Eto.Drawing.Image, Eto.Drawing.Image>();
        /// <summary>
        /// The inverse of the faded-by-normal map, kept so a faded image can be recognised and
        /// swapped back. Both maps are static and no code here removes entries, so each distinct
        /// icon is faded at most once per process.
        /// </summary>
        static readonly Dictionary<Eto.Drawing.Image, Eto.Drawing.Image> s_normalByFaded = new Dictionary<Eto.Drawing.Image, Eto.Drawing.Image>();
        /// <summary>
        /// Caches the IconSize rendering of each Icon, so Sized returns the same Image object for
        /// the same Icon. The reference equality checks in the fade maps rely on that.
        /// </summary>
        static readonly Dictionary<Eto.Drawing.Icon, Eto.Drawing.Image> s_sizedByIcon = new Dictionary<Eto.Drawing.Icon, Eto.Drawing.Image>();

        /// <summary>
        /// Returns null for a null icon. Otherwise it returns the cached 24x24 image, creating it
        /// with WithSize on the first request.
        /// </summary>
        static Eto.Drawing.Image Sized(Eto.Drawing.Icon icon)
        {
            if (icon == null) return null;
            if (!s_sizedByIcon.TryGetValue(icon, out var sized))
            {
                sized = icon.WithSize(IconSize);
                s_sizedByIcon[icon] = sized;
            }
            return sized;
        }

        /// <summary>
        /// Returns the faded partner of a normal image, creating and registering it in both maps on
        /// the first call.
        /// </summary>
        static Eto.Drawing.Image FadedIcon(Eto.Drawing.Image normal)
        {
            if (normal == null) return null;
            // An image that is already faded is returned as is, so applying dimming twice does not
            // fade a row's icon a second time.
            if (s_normalByFaded.ContainsKey(normal)) return normal;
            if (s_fadedByNormal.TryGetValue(normal, out var faded)) return faded;
            faded = MakeFadedImage(normal);
            s_fadedByNormal[normal] = faded;
            s_normalByFaded[faded] = normal;
            return faded;
        }

        /// <summary>
        /// Maps a faded image back to its normal image. Any other image, including null, is
        /// returned unchanged, so undimming a row that was never dimmed does nothing.
        /// </summary>
        static Eto.Drawing.Image NormalIcon(Eto.Drawing.Image image)
        {
            return image != null && s_normalByFaded.TryGetValue(image, out var normal)
                ? normal
                : image;
        }

        /// <summary>
        /// Draws the source image into a new 32-bit RGBA bitmap of IconSize, then scales the alpha
        /// of every pixel that is not fully transparent by DimIconOpacity.
        /// </summary>
        static Eto.Drawing.Image MakeFadedImage(Eto.Drawing.Image normal)
        {
            var size = IconSize;
            var bmp = new Eto.Drawing.Bitmap(size, Eto.Drawing.PixelFormat.Format32bppRgba);
            using (var g = new Eto.Drawing.Graphics(bmp))
            {
                g.AntiAlias = true;
                g.ImageInterpolation = Eto.Drawing.ImageInterpolation.High;
                // The source is drawn stretched to exactly IconSize, so the pixel loop below
                // covers the whole image whatever size the input had.
                g.DrawImage(normal, 0, 0, size.Width, size.Height);
            }

            using (var bd = bmp.Lock())
            {
                for (int y = 0; y < size.Height; y++)
                    for (int x = 0; x < size.Width; x++)
                    {
                        var px = bd.GetPixel(x, y);
                        // Fully transparent pixels are left alone because scaling zero gives zero,
                        // and skipping them avoids a SetPixel call.
                        if (px.A <= 0) continue;
                        px.A *= DimIconOpacity;
                        bd.SetPixel(x, y, px);
                    }
            }
            return bmp;
        }

        /// <summary>
        /// Walks the subtree depth first and puts the faded or normal icon in column 0 of each row,
        /// depending on whether the row's id is outside m_activeIds. Rows whose column 0 is not an
        /// Image are left alone, but their children are still visited.
        /// </summary>
        void ApplyIconDimming(TreeGridItem item)
        {
            if (item == null) return;
            var values = item.Values;
            if (values != null && values.Length > 0 && values[0] is Eto.Drawing.Image currentImage)
            {
                var id = GetId(item);
                bool shouldDim = m_activeIds != null && id != Guid.Empty && !m_activeIds.Contains(id);
                var targetImage = shouldDim ? FadedIcon(currentImage) : NormalIcon(currentImage);
                // The value is written only when the image actually changes, so rows that keep
                // their icon are not touched.
                if (!ReferenceEquals(targetImage, currentImage))
                    values[0] = targetImage;
            }
            foreach (var child in item.Children) ApplyIconDimming(child as TreeGridItem);
        }

        /// <summary>
        /// Queues one entry for a refresh of its icon and title and makes sure the flush timer is
        /// running. Updates that arrive within 250 ms of each other are applied together in one
        /// tree walk.
        /// </summary>
        void OnEntryDetailsUpdated(Guid id)
        {
            if (id == Guid.Empty) return;
            m_pendingDetailIds.Add(id);

            if (m_detailFlushTimer == null)
            {
                // Created lazily on the first update and then reused. The Interval is in seconds,
                // so 0.25 gives the 250 ms batch window.
                m_detailFlushTimer = new UITimer { Interval = 0.25 };
                m_detailFlushTimer.Elapsed += (s, e) => FlushDetailUpdates();
            }
            if (!m_detailTimerRunning)
            {
                m_detailTimerRunning = true;
                m_detailFlushTimer.Start();
            }
        }

        /// <summary>
        /// Clears the flag as well as stopping the timer, so the next update starts the timer
        /// again.
        /// </summary>
        void StopDetailFlushTimer()
        {
            m_detailTimerRunning = false;
            m_detailFlushTimer?.Stop();
        }

        /// <summary>
        /// Runs on the timer's tick. It applies every queued update in one depth-first walk and
        /// then stops the timer, so an idle view does no periodic work.
        /// </summary>
        void FlushDetailUpdates()
        {
            var view = m_fileNavTree as TreeGridView;
            // With no tree, or nothing queued, the queue is emptied and the timer stopped, so a
            // later update starts from a clean state.
            if (view?.DataStore == null || m_pendingDetailIds.Count == 0)
            {
                m_pendingDetailIds.Clear();
                StopDetailFlushTimer();
                return;
            }

            // Walk the tree and refresh icon and title of every queued row, reloading only that row.
            var pending = m_pendingDetailIds;
            // The walk visits every row, not only queued ones, because rows are found by the id in
            // column 4 and no id-to-row index exists.
            void Apply(TreeGridItem item)
            {
                if (item == null) return;
                var id = GetId(item);
                // Values[0] and Values[1] are both written, so a row needs at least two values.
                // Ids the view model no longer knows are skipped, leaving that row's old icon and
                // title.
                if (id != Guid.Empty && pending.Contains(id) && item.Values != null && item.Values.Length > 1)
                {
                    var entry = m_viewModel?.FindAuditEntryById(id);
                    if (entry != null)
                    {
                        item.Values[0] = GetImageForEntry(entry);
                        item.Values[1] = ComputeTitleForEntry(entry);
                        view.ReloadItem(item, false);
                    }
                }
                foreach (var child in item.Children) Apply(child as TreeGridItem);
            }

            Apply(view.DataStore as TreeGridItem);
            // Cleared only after the walk, so queued ids that match no row are dropped too.
            m_pendingDetailIds.Clear();
            StopDetailFlushTimer();
        }

        /// <summary>
        /// Builds a row title from the entry's name, or from a fallback when the name is blank:
        /// "Layer n" for layers and the ObjectType name otherwise. Status flags are appended in
        /// parentheses. With English strings, an unnamed layer at index 3 that is hidden and locked
        /// becomes "Layer 3 (Hidden, Locked)".
        /// </summary>
        static string ComputeTitleForEntry(AuditEntry entry)
        {
            string name;
            if (entry.ModelComponentType == ModelComponentType.Layer)
                name = string.IsNullOrWhiteSpace(entry.Name) ? $"Layer {entry.LayerIndex}" : entry.Name;
            else
                name = string.IsNullOrWhiteSpace(entry.Name) ? entry.ObjectType.ToString() : entry.Name;

            var extras = new List<string>();
            if (!entry.IsValid) extras.Add(Localization.LocalizeString("(Invalid)", 3528));
            if (entry.IsHidden) extras.Add(Localization.LocalizeString("(Hidden)", 3895));
            if (entry.IsLocked) extras.Add(Localization.LocalizeString("(Locked)", 3896));
            if (entry.IsInstanceDefinition) extras.Add(Localization.LocalizeString("(Block Def)", 3529));

            if (extras.Count > 0)
                name += $" ({string.Join(", ", extras.Select(s => s.Trim('(', ')')))})";
            return name;
        }

        // Returns the badged icon for an audit entry. The badged image is cached
        // per (kind, objectType, componentType, flags) so the same badge is not
        // redrawn for every row.
        static readonly Dictionary<(RenderContentKind, ObjectType, ModelComponentType, bool, bool, bool), Eto.Drawing.Image> s_iconCache =
            new Dictionary<(RenderContentKind, ObjectType, ModelComponentType, bool, bool, bool), Eto.Drawing.Image>();

        /// <summary>
        /// Returns the base icon with status badges for invalid, hidden and locked entries drawn on
        /// it. IsInstanceDefinition only affects the title and is neither in the key nor drawn.
        /// </summary>
        static Eto.Drawing.Image GetImageForEntry(AuditEntry entry)
        {
            var key = (entry.RenderContentKind, entry.ObjectType, entry.ModelComponentType,
                       !entry.IsValid, entry.IsHidden, entry.IsLocked);
            // The key holds every input that affects the icon, so entries that agree on all six
            // values share a single Image object. Entries are added and never removed.
            if (s_iconCache.TryGetValue(key, out var cached))
                return cached;

            var baseImg = GetBaseImageForEntry(entry);
            var badged = Audit3dmFileIcons.WithStatusBadges(
                baseImg, IconSize, !entry.IsValid, entry.IsHidden, entry.IsLocked);
            s_iconCache[key] = badged;
            return badged;
        }

        // Returns the un-badged icon for the given entry.
        internal static Eto.Drawing.Image GetBaseImageForEntry(AuditEntry entry)
        {
            // Chooses the first source that is set: the render content kind, then the object type,
            // then the model component type as a fallback.
            if (entry.RenderContentKind != RenderContentKind.None)
                return GetImageForRenderContentKind(entry.RenderContentKind);
            if (entry.ObjectType != ObjectType.None)
                return GetImageForObjectType(entry.ObjectType);
            return GetImageForComponentType(entry.ModelComponentType);
        }

        // Returns the localized type name for the given entry.
        internal static string FriendlyTypeName(AuditEntry entry)
        {
            // Returns the first applicable label: a known render content kind, then user data,
            // then the object type, then the component type. A null entry returns an empty string.
            if (entry == null) return string.Empty;

            if (entry.RenderContentKind != RenderContentKind.None)
            {
                // Render kinds not listed here fall through to the user data and object type
                // checks instead of returning a label.
                switch (entry.RenderContentKind)
                {
                    case RenderContentKind.Material:    return Localization.LocalizeString("Render Material", 3897);
                    case RenderContentKind.Environment: return Localization.LocalizeString("Render Environment", 3898);
                    case RenderContentKind.Texture:     return Localization.LocalizeString("Render Texture", 3899);
                }
            }

            // Checked before the object type, so user data attached to an object is labelled "User
            // Data" and not with the object's type.
            if (entry.IsUserData) return Localization.LocalizeString("User Data", 3900);

            if (entry.ObjectType != ObjectType.None)
            {
                switch (entry.ObjectType)
                {
                    case ObjectType.Point:               return Localization.LocalizeString("Point", 3901);
                    case ObjectType.PointSet:            return Localization.LocalizeString("Point Cloud", 3902);
                    case ObjectType.Curve:               return Localization.LocalizeString("Curve", 3903);
                    case ObjectType.Surface:             return Localization.LocalizeString("Surface", 3904);
                    case ObjectType.Brep:                return AuditEntry.BRepTitle;
                    case ObjectType.Extrusion:           return Localization.LocalizeString("Extrusion", 3906);
                    case ObjectType.SubD:                return Localization.LocalizeString("SubD", 3907);
                    case ObjectType.Mesh:                return Localization.LocalizeString("Mesh", 3908);
                    case ObjectType.Hatch:               return Localization.LocalizeString("Hatch", 3909);
                    case ObjectType.Annotation:          return Localization.LocalizeString("Annotation", 3910);
                    case ObjectType.TextDot:             return Localization.LocalizeString("Text Dot", 3911);
                    case ObjectType.Light:               return Localization.LocalizeString("Light", 3912);
                    case ObjectType.InstanceReference:   return Localization.LocalizeString("Block Instance", 3913);
                    case ObjectType.InstanceDefinition:  return Localization.LocalizeString("Block Definition", 3914);
                    case ObjectType.ClipPlane:           return Localization.LocalizeString("Clipping Plane", 3915);
                    case ObjectType.Cage:                return Localization.LocalizeString("Cage", 3916);
                    case ObjectType.Detail:              return Localization.LocalizeString("Detail", 3917);
                    case ObjectType.MorphControl:        return Localization.LocalizeString("Morph Control", 3918);
                    // An object type without a localized label falls back to its enum name, so a
                    // label is always returned.
                    default:                             return entry.ObjectType.ToString();
                }
            }

            switch (entry.ModelComponentType)
            {
                case ModelComponentType.Layer:              return Localization.LocalizeString("Layer", 3919);
                case ModelComponentType.Material:           return Localization.LocalizeString("Material", 3920);
                case ModelComponentType.Group:              return Localization.LocalizeString("Group", 3921);
                case ModelComponentType.InstanceDefinition: return Localization.LocalizeString("Block Definition", 3922);
                case ModelComponentType.LinePattern:        return Localization.LocalizeString("Line Pattern", 3923);
                case ModelComponentType.HatchPattern:       return Localization.LocalizeString("Hatch Pattern", 3924);
                case ModelComponentType.DimStyle:           return Localization.LocalizeString("Dimension Style", 3925);
                case ModelComponentType.TextStyle:          return Localization.LocalizeString("Text Style", 3926);
                case ModelComponentType.SectionStyle:       return Localization.LocalizeString("Section Style", 3927);
                case ModelComponentType.HistoryRecord:      return Localization.LocalizeString("History Record", 3928);
                case ModelComponentType.Markup:             return Localization.LocalizeString("Markup", 3929);
                case ModelComponentType.TextureMapping:     return Localization.LocalizeString("Texture Mapping", 3930);
                case ModelComponentType.EmbeddedFile:       return Localization.LocalizeString("Embedded File", 3931);
                case ModelComponentType.RenderLight:        return Localization.LocalizeString("Light", 3932);
                case ModelComponentType.RenderContent:      return Localization.LocalizeString("Render Content", 3933);
                case ModelComponentType.Image:              return Localization.LocalizeString("Image", 3934);
                case ModelComponentType.ModelGeometry:      return Localization.LocalizeString("Object", 3935);
                default:                                    return entry.ModelComponentType.ToString();
            }
        }

        /// <summary>
        /// Material, Environment and Texture get their own icons; any other kind falls back to the
        /// material icon.
        /// </summary>
        static Eto.Drawing.Image GetImageForRenderContentKind(RenderContentKind kind)
        {
            switch (kind)
            {
                case RenderContentKind.Material:
                    return Audit3dmFileIcons.MaterialIcon.WithSize(IconSize);
                case RenderContentKind.Environment:
                    return Audit3dmFileIcons.EnvironmentIcon.WithSize(IconSize);
                case RenderContentKind.Texture:
                    return Audit3dmFileIcons.TextureIcon.WithSize(IconSize);
                default:
                    return Audit3dmFileIcons.MaterialIcon.WithSize(IconSize);
            }
        }

        /// <summary>
        /// Setting this only stores the value and does not rebuild; RefreshForThreshold stores the
        /// value and reloads the tree.
        /// </summary>
        public long RuntimeSmallerItemsThreshold { get => m_runtimeSmallerItemsThreshold; set => m_runtimeSmallerItemsThreshold = value; }

        /// <summary>
        /// Every icon in the tree, the badged and faded ones included, is rendered at this size, so
        /// all rows have a uniform icon width.
        /// </summary>
        public static Size IconSize => new Size(24, 24);

        /// <summary>
        /// Builds the TreeGridView on the first access and returns the same instance afterwards.
        /// The column cells read fixed row value indices: 0 icon, 1 title, 2 count, 3 size and 4
        /// id. Every row builder must fill values in that order, and GetId depends on index 4.
        /// </summary>
        public Control FileNavTree
        {
            get
            {
                if (m_fileNavTree is not null)
                    return m_fileNavTree;

                var navTree = new TreeGridView
                {
                    Size = new Size(300, 150),
                    Style = "mac-opaque-header",
                };

                // A single cell shows the icon from value 0 beside the title from value 1.
                navTree.Columns.Add(new GridColumn
                {
                    DataCell = new ImageTextCell(0, 1),
                    HeaderText = Localization.LocalizeString("Entry", 3501) + "              ", //Extra spaces for padding from column edge
                    AutoSize = false,
                    Width = 200,
                    Resizable = true,
                    Editable = false
                });

                navTree.Columns.Add(new GridColumn
                {
                    DataCell = new TextBoxCell(2) { TextAlignment = TextAlignment.Right }, //Count
                    HeaderText = Localization.LocalizeString("Count", 3502),
                    AutoSize = false,
                    Width = 50,
                    Resizable = true,
                    Editable = false,
                    HeaderTextAlignment = TextAlignment.Right,
                });

                // The only sortable column. It is kept in m_sizeColumn because the size-format
                // menu opens from clicks on its header.
                m_sizeColumn = new GridColumn
                {
                    DataCell = new TextBoxCell(3) { TextAlignment = TextAlignment.Right }, //Size
                    HeaderText = Localization.LocalizeString("Size", 3503),
                    AutoSize = false,
                    Width = 120,
                    Resizable = true,
                    Editable = false,
                    Sortable = true,
                    HeaderTextAlignment = TextAlignment.Right,
                };
                navTree.Columns.Add(m_sizeColumn);

                // A fixed-width spacer column bound to an empty string, with no row value behind
                // it. It separates the size column from the UUID column.
                navTree.Columns.Add(new GridColumn()
                {
                    HeaderText = "",
                    DataCell = new TextBoxCell() { Binding = Binding.Property((string r) => "") },
                    Resizable = false,
                    AutoSize = false,
                    Width = 30
                });

                // Shows value 4, the same id text that GetId parses for every lookup in this
                // class.
                navTree.Columns.Add(new GridColumn
                {
                    DataCell = new TextBoxCell(4), //ID
                    HeaderText = Localization.LocalizeString("UUID", 3504) + "       ", //Extra spaces for padding from column edge
                    AutoSize = false,
                    Width = 200,
                    Resizable = true,
                    Editable = true,
                });

                // Besides logging, the handlers attached here push grid selection changes to the
                // view model and open the size-format menu, so they must be attached before the
                // tree is used.
                LogEvents(navTree);
                navTree.CellFormatting += (s, e) => OnCellFormatting(e);
                m_fileNavTree = navTree;
                return m_fileNavTree;
            }
        }

        /// <summary>
        /// The generic file icon at IconSize, used for the root row, the "Smaller items" rows and
        /// unmatched types. Because it comes from Sized, every use returns the same cached object.
        /// </summary>
        static Eto.Drawing.Image DefaultImage => Sized(Audit3dmFileIcons.Audit3dmFileIcon);

        /// <summary>
        /// Reads and writes through the view model. Without one, it reports Auto and ignores
        /// writes.
        /// </summary>
        public SizeFormat CurrentSizeFormat
        {
            get => ViewModel != null ? ViewModel.CurrentSizeFormat : SizeFormat.Auto;
            set
            {
                if (ViewModel != null) ViewModel.CurrentSizeFormat = value;
            }
        }

        /// <summary>
        /// The header is updated first, then all rows are rebuilt, because size texts are formatted
        /// once when a row is built and do not change afterwards.
        /// </summary>
        void OnSizeFormatChanged()
        {
            UpdateSizeColumnHeader();
            RebuildPreservingState();
        }

        /// <summary>
        /// Reloads the tree with the current settings while keeping which rows were expanded and
        /// which was selected. It matches rows by id, because the reload creates new row objects.
        /// </summary>
        public void RebuildPreservingState()
        {
            // Both must be captured before the reload, since LoadFileDataStore replaces the
            // DataStore and with it every row object.
            var expandedGuids = GetExpandedGuids();
            var currentlySelectedItem = (FileNavTree as TreeGridView)?.SelectedItem;
            var currentlySelectedGuid = currentlySelectedItem != null ? GetId(currentlySelectedItem) : Guid.Empty;

            // No progress reporter and a token that never cancels, because this rebuild is not
            // part of a load with a progress display.
            LoadFileDataStore(null, System.Threading.CancellationToken.None);

            RestoreExpandedState(expandedGuids);

            if (currentlySelectedGuid != Guid.Empty)
            {
                SetSelected(currentlySelectedGuid);
            }
        }

        /// <summary>
        /// Reading FileNavTree here creates the grid at construction, so m_fileNavTree is set
        /// before any other member casts it.
        /// </summary>
        public FileNavigatorTreeGridView()
        {
            Content = FileNavTree;
        }

        /// <summary>
        /// Sets the size column's header text to match the current format; Auto and unknown formats
        /// both show plain "Size".
        /// </summary>
        private void UpdateSizeColumnHeader()
        {
            if (m_sizeColumn != null)
            {
                switch (CurrentSizeFormat)
                {
                    case SizeFormat.Auto:
                        m_sizeColumn.HeaderText = Localization.LocalizeString("Size", 3505);
                        break;
                    case SizeFormat.Bytes:
                        m_sizeColumn.HeaderText = Localization.LocalizeString("Size (bytes)", 3506);
                        break;
                    case SizeFormat.Kilobytes:
                        m_sizeColumn.HeaderText = Localization.LocalizeString("Size (KB)", 3507);
                        break;
                    case SizeFormat.Megabytes:
                        m_sizeColumn.HeaderText = Localization.LocalizeString("Size (MB)", 3508);
                        break;
                    case SizeFormat.Gigabytes:
                        m_sizeColumn.HeaderText = Localization.LocalizeString("Size (GB)", 3509);
                        break;
                    default:
                        m_sizeColumn.HeaderText = Localization.LocalizeString("Size", 3510);
                        break;
                }
            }
        }

        /// <summary>
        /// Builds a new menu on each header click, with the current size format checked.
        /// </summary>
        ContextMenu CreateSizeFormatContextMenu()
        {
            var contextMenu = new ContextMenu();

            var autoItem = new CheckMenuItem
            {
                Text = Localization.LocalizeString("Auto", 3511),
                Checked = CurrentSizeFormat == SizeFormat.Auto
            };
            // Clicking only writes the format into the view model. This class changes the header
            // and rebuilds rows only in its SizeFormatChanged handler.
            autoItem.Click += (s, e) => CurrentSizeFormat = SizeFormat.Auto;
            contextMenu.Items.Add(autoItem);

            contextMenu.Items.Add(new SeparatorMenuItem());

            var bytesItem = new CheckMenuItem
            {
                Text = Localization.LocalizeString("Bytes", 3512),
                Checked = CurrentSizeFormat == SizeFormat.Bytes
            };
            bytesItem.Click += (s, e) => CurrentSizeFormat = SizeFormat.Bytes;
            contextMenu.Items.Add(bytesItem);

            var kbItem = new CheckMenuItem
            {
                Text = Localization.LocalizeString("Kilobytes (KB)", 3513),
                Checked = CurrentSizeFormat == SizeFormat.Kilobytes
            };
            kbItem.Click += (s, e) => CurrentSizeFormat = SizeFormat.Kilobytes;
            contextMenu.Items.Add(kbItem);

            var mbItem = new CheckMenuItem
            {
                Text = Localization.LocalizeString("Megabytes (MB)", 3514),
                Checked = CurrentSizeFormat == SizeFormat.Megabytes
            };
            mbItem.Click += (s, e) => CurrentSizeFormat = SizeFormat.Megabytes;
            contextMenu.Items.Add(mbItem);

            var gbItem = new CheckMenuItem
            {
                Text = Localization.LocalizeString("Gigabytes (GB)", 3515),
                Checked = CurrentSizeFormat == SizeFormat.Gigabytes
            };
            gbItem.Click += (s, e) => CurrentSizeFormat = SizeFormat.Gigabytes;
            contextMenu.Items.Add(gbItem);

            return contextMenu;
        }

        /// <summary>
        /// Delegates to the view model's format. Without a view model, the raw byte count is shown
        /// with group separators, for example 1234567 gives "1,234,567" in a culture that groups
        /// with commas.
        /// </summary>
        private string FormatSize(long bytes)
        {
            if (ViewModel != null)
                return ViewModel.FormatSize(bytes);
            else
                return $"{bytes:N0}";
        }

        /// <summary>
        /// Builds the standard row menu with Zoom first and Copy UUID second. Both actions ask the
        /// callback for the entry at click time, not at build time, so they act on whichever row is
        /// selected when clicked.
        /// </summary>
        public static ContextMenu CreateContextMenu(AuditViewModel viewModel, Func<AuditEntry> getSelectedEntry)
        {
            var contextMenu = new ContextMenu();
            var zoomItem = new ButtonMenuItem { Text = Localization.LocalizeString("Zoom to Object in Rhino", 3885) };
            var copyUuidItem = new ButtonMenuItem { Text = Localization.LocalizeString("Copy UUID to Clipboard", 3886) };

            zoomItem.Click += (a, b) =>
            {
                var entry = getSelectedEntry();
                if (entry == null) return;
                AuditEntryReveal.ZoomTo(entry, RhinoDoc.ActiveDoc, viewModel);
            };

            copyUuidItem.Click += (a, b) =>
            {
                var entry = getSelectedEntry();
                if (entry == null) return;
                // Entries without an id, such as one parsed from an empty column 4, have nothing
                // to copy, so the click does nothing.
                if (entry.Id == Guid.Empty) return;
                using (var clipboard = new Clipboard())
                {
                    clipboard.Text = entry.Id.ToString();
                    RhinoApp.WriteLine(Localization.LocalizeString("Copied UUID: {0} to clipboard", 3887), entry.Id);
                }
            };

            // The order matters: LoadFileDataStore takes Items[0] to be the zoom item when it
            // updates that item's Enabled state.
            contextMenu.Items.Add(zoomItem);
            contextMenu.Items.Add(copyUuidItem);

            return contextMenu;
        }

        /// <summary>
        /// Parses the id stored as text in value 4. Items that are not TreeGridItem, empty text,
        /// and text that does not parse all give Guid.Empty, which every caller treats as "no id".
        /// </summary>
        Guid GetId(ITreeGridItem item)
        {
            var treeItem = item as TreeGridItem;
            var guid = Guid.Empty;
            if (treeItem != null)
            {
                // Each row stores its id as text in column 4.
                var uuidText = (string)treeItem.Values[4];
                if (!string.IsNullOrEmpty(uuidText))
                    Guid.TryParse(uuidText, out guid);
            }
            return guid;
        }

        /// <summary>
        /// Replaces the whole tree with a new root row built from the view model's entries, sorted
        /// by size, largest first, and reports progress from 85 to 94. On the first call it also
        /// attaches the right-click behaviour.
        /// </summary>
        public void LoadFileDataStore(IProgress<int> progress, System.Threading.CancellationToken cancelToken)
        {
            // This method covers only the 85 to 94 band of a larger progress range, so it starts
            // by reporting the lower bound.
            progress?.Report(85);

            var treeGridView = FileNavTree as TreeGridView;
            // Context menu support (right-click zoom + copy UUID).
            if (treeGridView != null && !m_contextMenuSetup && Platform.Supports<ContextMenu>())
            {
                // Set before the handlers are attached, so a later call never attaches them twice.
                m_contextMenuSetup = true;

                // When the audited file is the active document, rows get the full menu with zoom
                // and reveal actions. Otherwise only an Expand item for rows that have children is
                // offered.
                if (ViewModel?.AuditThisDocument == true)
                {
                    // The menu is rebuilt on each open: reveal actions and Expand for the selected
                    // row are added above the standard items, and Zoom is disabled when it cannot apply.
                    var menu = CreateContextMenu(ViewModel, () =>
                    {
                        var item = treeGridView.SelectedItem;
                        if (item == null) return null;
                        return ViewModel?.FindAuditEntryById(GetId(item));
                    });
                    // Relies on CreateContextMenu adding the zoom item first. It is kept so that
                    // each opening of the menu can enable or disable it.
                    var zoomItem = menu.Items.Count > 0 ? menu.Items[0] : null;

                    // A right click first selects the row under the pointer, so the menu's Opening
                    // handler and the click actions read that row through SelectedItem.
                    treeGridView.MouseDown += (sender, me) =>
                    {
                        if (me.Buttons == MouseButtons.Alternate)
                        {
                            var cell = treeGridView.GetCellAt(me.Location);
                            if (cell?.Item != null)
                            {
                                treeGridView.SelectedItem = cell.Item as ITreeGridItem;
                            }
                        }
                    };

                    // Extra entries inserted ABOVE the standard menu items based on which row
                    // is selected. Tracked separately so we can clear them on every
                    // open and rebuild them for the new row.
                    var dynamicTopItems = new List<MenuItem>();

                    // Runs on every opening. It removes the items added last time, then inserts
                    // the reveal actions for the current row and, if the row has children, an
                    // Expand item at the very top, each block followed by a separator.
                    menu.Opening += (s, e) =>
                    {
                        var selectedItem = treeGridView.SelectedItem;
                        var treeItem = selectedItem as TreeGridItem;
                        var id = selectedItem != null ? GetId(selectedItem) : Guid.Empty;
                        var entry = ViewModel?.FindAuditEntryById(id);
                        bool hasChildren = treeItem?.Children != null && treeItem.Children.Count > 0;

                        // Only items recorded in dynamicTopItems are removed, so the two standard
                        // items stay in place across openings.
                        foreach (var added in dynamicTopItems) menu.Items.Remove(added);
                        dynamicTopItems.Clear();

                        // Reveal section, built from the actions available for the entry.
                        var doc = RhinoDoc.ActiveDoc;
                        // Entries that cannot be found by the row's id, including rows with no id,
                        // get no reveal section.
                        var actions = entry != null
                            ? AuditEntryReveal.GetActions(entry, doc, ViewModel)
                            : null;
                        var dynamicRevealItems = new List<MenuItem>();
                        if (actions != null)
                        {
                            foreach (var action in actions)
                            {
                                var item = new ButtonMenuItem
                                {
                                    Text = action.Label,
                                    Enabled = action.Enabled,
                                };
                                var capturedAction = action;
                                item.Click += (s2, ea) => capturedAction.Run();
                                dynamicRevealItems.Add(item);
                            }
                        }
                        // The separator goes in at index 0 first. The actions are then inserted
                        // above it, so it ends up below the last action and above the standard
                        // items.
                        if (dynamicRevealItems.Count > 0)
                        {
                            var separator = new SeparatorMenuItem();
                            menu.Items.Insert(0, separator);
                            dynamicTopItems.Add(separator);
                            // Insert in reverse so the actions keep their original order.
                            for (int i = dynamicRevealItems.Count - 1; i >= 0; i--)
                            {
                                menu.Items.Insert(0, dynamicRevealItems[i]);
                                dynamicTopItems.Add(dynamicRevealItems[i]);
                            }
                        }

                        // Expand — at the very top, above the reveal section.
                        if (hasChildren)
                        {
                            // The row's displayed title (value 1) names the target in the menu
                            // text, with the raw id as a fallback for rows with fewer values.
                            var text = treeItem.Values?.Length > 1
                                ? Convert.ToString(treeItem.Values[1])
                                : id.ToString();
                            var expandItem = new ButtonMenuItem { Text = string.Format(Localization.LocalizeString("Expand {0}", 3888), text) };
                            expandItem.Click += (s2, ea) =>
                            {
                                // A row with children but no parsable id, such as the root row,
                                // shows the Expand item, but clicking it does nothing.
                                if (id != Guid.Empty) ViewModel?.RequestExpand(id);
                            };
                            var expandSeparator = new SeparatorMenuItem();
                            menu.Items.Insert(0, expandSeparator);
                            menu.Items.Insert(0, expandItem);
                            dynamicTopItems.Add(expandItem);
                            dynamicTopItems.Add(expandSeparator);
                        }

                        if (zoomItem != null)
                        {
                            // Zoom is disabled for rows without an entry and for hidden entries,
                            // as well as whenever CanZoom refuses.
                            zoomItem.Enabled = AuditEntryReveal.CanZoom(entry, doc)
                                && entry != null && !entry.IsHidden;
                        }
                    };

                    treeGridView.ContextMenu = menu;
                }
                else
                {
                    // Preview mode: right-click on a row with children → Expand <name>.
                    // No zoom items available because the audited file is not the active document.
                    treeGridView.MouseDown += (sender, me) =>
                    {
                        // A new menu is built on each right click. It appears only for rows that
                        // have children and a parsable id; other rows get no menu.
                        if (me.Buttons != MouseButtons.Alternate) return;
                        var cell = treeGridView.GetCellAt(me.Location);
                        var clicked = cell?.Item as TreeGridItem;
                        if (clicked == null || clicked.Children == null || clicked.Children.Count == 0) return;

                        var id = GetId(clicked);
                        if (id == Guid.Empty) return;
                        var text = clicked.Values?.Length > 1 ? Convert.ToString(clicked.Values[1]) : id.ToString();

                        var contextMenu = new ContextMenu();
                        var expandItem = new ButtonMenuItem { Text = string.Format(Localization.LocalizeString("Expand {0}", 2030), text) };
                        expandItem.Click += (s2, ea) => ViewModel?.RequestExpand(id);
                        contextMenu.Items.Add(expandItem);
                        contextMenu.Show(treeGridView);
                        // Marking the event handled keeps the default mouse handling from also
                        // processing this right click after the menu was shown.
                        me.Handled = true;
                    };
                }
            }


            // The root row's value 4 is the literal text "Id", so GetId returns Guid.Empty for it.
            // As a result it is never selected by id, recorded as expanded, or dimmed.
            var rootFileEntry = new TreeGridItem
            {
                Expanded = false,
                Values = new object[] {
                    DefaultImage,
                    "Entries",
                    "Count",
                    "Size",
                    "Id"
                }
            };

            // ViewModel is dereferenced here without a check, so the view model must be set before
            // this method is called.
            var sortedEntries = ViewModel.AuditEntries.OrderByDescending(s => s.SizeInBytes).ToList();
            List<AuditEntry> smallerItems = null;
            Guid smallerItemsId = FileAuditor.RootSmallerItemsId;
            // The root's small children are folded only when the view model lists the root
            // "Smaller items" id and has a child list for it.
            if (ViewModel.SmallerItemsIds.Contains(smallerItemsId) &&
                ViewModel.SmallerItemsChildIds.TryGetValue(smallerItemsId, out var rootSmallChildIds))
            {
                var rootSmallChildIdSet = new System.Collections.Generic.HashSet<Guid>(rootSmallChildIds);
                long threshold = RuntimeSmallerItemsThreshold;
                // The two filters below are exact complements, so each entry lands in exactly one
                // list. With a threshold of 1000, a listed child of 500 bytes is folded, while a
                // listed child of 2000 bytes and any unlisted child stay at the top level. With a
                // threshold of 0, every listed child is folded.
                smallerItems = sortedEntries.Where(e => rootSmallChildIdSet.Contains(e.Id) && (threshold <= 0 || e.SizeInBytes < threshold)).ToList();
                sortedEntries = sortedEntries.Where(e => !rootSmallChildIdSet.Contains(e.Id) || (threshold > 0 && !(e.SizeInBytes < threshold))).ToList();
            }

            for (var i = 0; i < sortedEntries.Count; i++)
            {
                var entry = sortedEntries[i];
                rootFileEntry.Children.Add(BuildTableTreeItem(entry));
                // Spreads the top-level build across nine percent of the range. With 10 entries,
                // the fifth gives 85 + 5*9/10 = 89 and the last gives 94. The multiplication is
                // done in long arithmetic, and the result is capped at 94.
                int pct = 85 + (int)((i + 1) * 9L / sortedEntries.Count);
                if (pct > 94) pct = 94;
                progress?.Report(pct);
            }
            // Unlike nested levels, the root's small items are built with BuildTableTreeItem, so
            // each of them keeps its full table subtree under the "Smaller items" row.
            if (smallerItems != null && smallerItems.Count > 0)
            {
                var smallerItemsTreeEntry = new TreeGridItem { Expanded = false };
                long totalBytes = smallerItems.Sum(s => s.SizeInBytes);
                string smallerItemsText = Localization.LocalizeString("Smaller items", 1754);
                smallerItemsTreeEntry.Values = new object[] { DefaultImage, smallerItemsText, smallerItems.Count.ToString(), FormatSize(totalBytes), smallerItemsId.ToString() };
                foreach (var child in smallerItems.OrderByDescending(s => s.SizeInBytes))
                {
                    smallerItemsTreeEntry.Children.Add(BuildTableTreeItem(child));
                }
                rootFileEntry.Children.Add(smallerItemsTreeEntry);
            }

            // Assigning a new store replaces every row object; callers that need expansion or
            // selection kept restore them by id afterwards.
            treeGridView.DataStore = rootFileEntry;

            // The rows are new, so the set of active ids and the faded icons are rebuilt for the
            // existing dim root, which keeps dimming in place across reloads.
            if (m_dimRootId != null)
            {
                RecomputeActiveIds();
                ApplyIconDimming(treeGridView.DataStore as TreeGridItem);
            }

            // Reported again at the end, so the upper bound is reached even when there are no
            // top-level entries.
            progress?.Report(94);
        }

        /// <summary>
        /// Builds a "Smaller items" row whose count is the number of folded entries and whose size
        /// is their total. Layer children keep their full layer subtree; other children become
        /// single rows without children.
        /// </summary>
        private TreeGridItem BuildSmallerItemsTreeEntry(List<AuditEntry> smallerItems, Guid smallerItemsId)
        {
            var treeEntry = new TreeGridItem { Expanded = false };
            long totalBytes = smallerItems.Sum(s => s.SizeInBytes);
            string smallerItemsText = Localization.LocalizeString("Smaller items", 1754);
            // The row's id is the view model's id for this group, so it can be found, expanded and
            // restored like any entry row.
            treeEntry.Values = new object[] { DefaultImage, smallerItemsText, smallerItems.Count.ToString(), FormatSize(totalBytes), smallerItemsId.ToString() };
            foreach (var item in smallerItems.OrderByDescending(s => s.SizeInBytes))
            {
                if (item.ModelComponentType == ModelComponentType.Layer)
                    treeEntry.Children.Add(BuildLayerTreeItem(item));
                else
                {
                    var entryTreeItem = new TreeGridItem { Expanded = false };
                    entryTreeItem.Values = new object[] { GetImageForEntry(item), ComputeTitleForEntry(item), " ", FormatSize(item.SizeInBytes), item.Id.ToString() };
                    treeEntry.Children.Add(entryTreeItem);
                }
            }
            return treeEntry;
        }

        /// <summary>
        /// Builds a row for one top-level table and its children. Layers recurse through
        /// BuildLayerTreeItem, other children get one row each, and a child's own children are
        /// added as grandchild rows. Small children go into a trailing "Smaller items" row.
        /// </summary>
        private TreeGridItem BuildTableTreeItem(AuditEntry auditEntry)
        {
            var tableTreeItem = new TreeGridItem { Expanded = false };
            Eto.Drawing.Image image = GetImageForTableTCode(auditEntry.TCODE);
            var name = string.IsNullOrWhiteSpace(auditEntry.Name) ? auditEntry.ObjectType.ToString() : auditEntry.Name;
            List<AuditEntry> children = auditEntry.Children;

            //Check if Object Table
            if (auditEntry.TCODE == TcodeObjectTable)
            {
                // With organize-by-layer on, the object table's rows come from the view model's
                // layer tree instead of the table's own children.
                if (ViewModel?.OrganizeObjectTableByLayer == true)
                    children = ViewModel.GetObjectTableOrganizedByLayer();
            }

            // The count always comes from the table's own Children, even when the object table's
            // rows are organized by layer.
            var count = auditEntry.Children is { Count: > 0 } ? auditEntry.Children.Count.ToString() : "";
            tableTreeItem.Values = new object[] { image, name, count, FormatSize(auditEntry.SizeInBytes), auditEntry.Id.ToString() };
            if (children != null && children.Any())
            {
                var sortedChildren = children.OrderByDescending(s => s.SizeInBytes).ToList();
                List<AuditEntry> smallerItems = null;
                Guid parentSmallerItemsId = Guid.Empty;
                // The "Smaller items" id is looked up by this table's id. The later indexer on
                // SmallerItemsChildIds assumes the view model also holds a child list for that id.
                if (ViewModel != null && ViewModel.ParentToSmallerItemsId.TryGetValue(auditEntry.Id, out parentSmallerItemsId))
                {
                    var smallChildIdSet = new System.Collections.Generic.HashSet<Guid>(ViewModel.SmallerItemsChildIds[parentSmallerItemsId]);
                    long threshold = RuntimeSmallerItemsThreshold;
                    smallerItems = sortedChildren.Where(e => smallChildIdSet.Contains(e.Id) && (threshold <= 0 || e.SizeInBytes < threshold)).ToList();
                    sortedChildren = sortedChildren.Where(e => !smallChildIdSet.Contains(e.Id) || (threshold > 0 && !(e.SizeInBytes < threshold))).ToList();
                }
                foreach (var child in sortedChildren)
                {
                    if (child.ModelComponentType == ModelComponentType.Layer)
                        tableTreeItem.Children.Add(BuildLayerTreeItem(child));
                    else
                    {
                        var childTreeItem = new TreeGridItem { Expanded = false };
                        Eto.Drawing.Image childImage = GetImageForEntry(child);
                        if (child.Children != null && child.Children.Any())
                        {
                            // Name and icon follow the last flag that matches, so user data wins
                            // over attributes and attributes win over geometry.
                            foreach (var grandchild in child.Children.OrderByDescending(s => s.SizeInBytes))
                            {
                                var grandchildTreeItem = new TreeGridItem { Expanded = false };
                                Eto.Drawing.Image grandchildImage = null;
                                var grandchildName = "";
                                if (grandchild.ModelComponentType == ModelComponentType.ModelGeometry)
                                {
                                    grandchildName = Localization.LocalizeString("Geometry", 3526);
                                    grandchildImage = Sized(Audit3dmFileIcons.GeometryIcon);
                                }
                                if (grandchild.IsAttribute)
                                {
                                    grandchildName = Localization.LocalizeString("Attributes", 3527);
                                    grandchildImage = Sized(Audit3dmFileIcons.AttributeIcon);
                                }
                                if (grandchild.IsUserData)
                                {
                                    grandchildName = string.IsNullOrEmpty(grandchild.Name) ? Localization.LocalizeString("UserData", 3839) : grandchild.Name;
                                    grandchildImage = Sized(Audit3dmFileIcons.UserTextIcon);
                                }

                                // A grandchild that matches none of the three flags gets the
                                // normal title and badged icon instead of an empty name.
                                if (string.IsNullOrEmpty(grandchildName))
                                {
                                    grandchildName = ComputeTitleForEntry(grandchild);
                                    grandchildImage = GetImageForEntry(grandchild);
                                }
                                grandchildTreeItem.Values = new object[] { grandchildImage, grandchildName, " ", FormatSize(grandchild.SizeInBytes), grandchild.Id.ToString() };
                                childTreeItem.Children.Add(grandchildTreeItem);
                            }
                        }
                        // Leaf rows put a single space in the count column, so their count cell is
                        // not empty text.
                        childTreeItem.Values = new object[] { childImage, ComputeTitleForEntry(child), " ", FormatSize(child.SizeInBytes), child.Id.ToString() };
                        tableTreeItem.Children.Add(childTreeItem);
                    }
                }
                if (smallerItems != null && smallerItems.Count > 0)
                {
                    // Added last, so the "Smaller items" row always sits below the larger
                    // children, which are sorted largest first.
                    tableTreeItem.Children.Add(BuildSmallerItemsTreeEntry(smallerItems, parentSmallerItemsId));
                }
            }

            return tableTreeItem;
        }

        /// <summary>
        /// Builds a row for a layer. Sub-layers recurse through this method, objects go through
        /// BuildObjectTreeItem, and small children are folded as in BuildTableTreeItem.
        /// </summary>
        private TreeGridItem BuildLayerTreeItem(AuditEntry layerNode)
        {
            var layerItem = new TreeGridItem { Expanded = false };
            var image = GetImageForEntry(layerNode);
            string nameWithExtras = ComputeTitleForEntry(layerNode);

            // The count shows the number of direct children, sub-layers and objects together. A
            // layer without children shows an empty count.
            var layerCounterText = layerNode.Children != null && layerNode.Children.Count > 0 ? layerNode.Children.Count.ToString() : "";
            layerItem.Values = new object[] { image, nameWithExtras, layerCounterText, FormatSize(layerNode.SizeInBytes), layerNode.Id.ToString() };
            if (layerNode.Children != null && layerNode.Children.Any())
            {
                var sortedChildren = layerNode.Children.OrderByDescending(o => o.SizeInBytes).ToList();
                List<AuditEntry> smallerItems = null;
                Guid parentSmallerItemsId = Guid.Empty;
                if (ViewModel != null && ViewModel.ParentToSmallerItemsId.TryGetValue(layerNode.Id, out parentSmallerItemsId))
                {
                    var smallChildIdSet = new System.Collections.Generic.HashSet<Guid>(ViewModel.SmallerItemsChildIds[parentSmallerItemsId]);
                    long threshold = RuntimeSmallerItemsThreshold;
                    smallerItems = sortedChildren.Where(e => smallChildIdSet.Contains(e.Id) && (threshold <= 0 || e.SizeInBytes < threshold)).ToList();
                    sortedChildren = sortedChildren.Where(e => !smallChildIdSet.Contains(e.Id) || (threshold > 0 && !(e.SizeInBytes < threshold))).ToList();
                }
                foreach (var child in sortedChildren)
                {
                    if (child.ModelComponentType == ModelComponentType.Layer)
                        layerItem.Children.Add(BuildLayerTreeItem(child));
                    else
                        layerItem.Children.Add(BuildObjectTreeItem(child));
                }
                if (smallerItems != null && smallerItems.Count > 0)
                {
                    layerItem.Children.Add(BuildSmallerItemsTreeEntry(smallerItems, parentSmallerItemsId));
                }
            }

            return layerItem;
        }

        /// <summary>
        /// Builds a row for one object. Only geometry entries get child rows, one for each
        /// geometry, attribute or user data part, sorted largest first.
        /// </summary>
        private TreeGridItem BuildObjectTreeItem(AuditEntry obj)
        {
            var objectItem = new TreeGridItem { Expanded = false };
            Eto.Drawing.Image image = GetImageForEntry(obj);

            // Children that match none of the three flags below get an empty name and no icon,
            // since this builder has no fallback to the entry's own title and icon.
            if (obj.ModelComponentType == ModelComponentType.ModelGeometry && obj.Children != null && obj.Children.Any())
            {
                foreach (var child in obj.Children.OrderByDescending(s => s.SizeInBytes))
                {
                    var childItem = new TreeGridItem { Expanded = false };
                    Eto.Drawing.Image childImage = null;
                    string childName = "";
                    if (child.ModelComponentType == ModelComponentType.ModelGeometry)
                    {
                        childName = Localization.LocalizeString("Geometry", 3526);
                        childImage = Sized(Audit3dmFileIcons.GeometryIcon);
                    }
                    if (child.IsAttribute)
                    {
                        childName = Localization.LocalizeString("Attributes", 3527);
                        childImage = Sized(Audit3dmFileIcons.AttributeIcon);
                    }
                    if (child.IsUserData)
                    {
                        childName = string.IsNullOrEmpty(child.Name) ? Localization.LocalizeString("User Data", 3838) : child.Name;
                        childImage = Sized(Audit3dmFileIcons.UserTextIcon);
                    }
                    childItem.Values = new object[] { childImage, childName, " ", FormatSize(child.SizeInBytes), child.Id.ToString() };
                    objectItem.Children.Add(childItem);
                }
            }

            // The row's own values are set after its children, but they still follow the fixed
            // order 0 icon, 1 title, 2 count, 3 size and 4 id.
            objectItem.Values = new object[] { image, ComputeTitleForEntry(obj), " ", FormatSize(obj.SizeInBytes), obj.Id.ToString() };
            return objectItem;
        }

        #region SmallerItemsThreshold

        /// <summary>
        /// Returns at once when the threshold is unchanged, which avoids a full rebuild.
        /// </summary>
        public void RefreshForThreshold(long runtimeThreshold)
        {
            if (runtimeThreshold == RuntimeSmallerItemsThreshold)
                return;

            var expandedGuids = GetExpandedGuids();
            var currentlySelectedItem = (FileNavTree as TreeGridView)?.SelectedItem;
            var currentlySelectedGuid = currentlySelectedItem != null ? GetId(currentlySelectedItem) : Guid.Empty;

            // The new threshold is stored only after expansion and selection are captured, and
            // before the reload, which reads it while splitting small children.
            m_runtimeSmallerItemsThreshold = runtimeThreshold;
            LoadFileDataStore(null, System.Threading.CancellationToken.None);

            RestoreExpandedState(expandedGuids);

            if (currentlySelectedGuid != Guid.Empty)
            {
                SetSelected(currentlySelectedGuid);
            }
        }

        /// <summary>
        /// Collects the ids of all expanded rows in the current tree, depth first, from the root
        /// row down. Rows with Guid.Empty ids are not collected.
        /// </summary>
        private HashSet<Guid> GetExpandedGuids()
        {
            var expanded = new HashSet<Guid>();
            void Collect(TreeGridItem item)
            {
                if (item == null) return;
                if (item.Expanded)
                {
                    var id = GetId(item);
                    if (id != Guid.Empty) expanded.Add(id);
                }
                foreach (var child in item.Children)
                    Collect(child as TreeGridItem);
            }
            var treeView = FileNavTree as TreeGridView;
            if (treeView?.DataStore == null) return expanded;
            Collect(treeView.DataStore as TreeGridItem);
            return expanded;
        }

        /// <summary>
        /// Expands each row of the new tree whose id was expanded before, then reloads once. Ids
        /// that no longer have a row, such as a small item that moved under a new parent row, are
        /// ignored.
        /// </summary>
        private void RestoreExpandedState(HashSet<Guid> expandedGuids)
        {
            void Restore(TreeGridItem item)
            {
                if (item == null) return;
                var id = GetId(item);
                if (id != Guid.Empty && expandedGuids.Contains(id))
                    item.Expanded = true;
                foreach (var child in item.Children)
                    Restore(child as TreeGridItem);
            }

            if (expandedGuids == null || expandedGuids.Count == 0) return;
            var treeView = FileNavTree as TreeGridView;
            if (treeView?.DataStore == null) return;

            Restore(treeView.DataStore as TreeGridItem);
            // Expanded is set on the row objects directly, so a reload is needed before the grid
            // shows them opened.
            treeView.ReloadData();
        }

        #endregion

        /// <summary>
        /// Selects the first row, in depth-first order, whose id matches. It does not expand
        /// ancestors, unlike RevealAndSelect, and it searches from the top-level rows down, so the
        /// root row is never matched.
        /// </summary>
        public void SetSelected(Guid guid)
        {
            var treeGridView = m_fileNavTree as TreeGridView;
            var dataStore = treeGridView.DataStore;
            if (dataStore != null)
            {
                for (int i = 0; i < dataStore.Count; i++)
                {
                    var rootItem = dataStore[i] as TreeGridItem;
                    var itemToSelect = FindTreeItem(rootItem, guid);
                    if (itemToSelect != null)
                    {
                        treeGridView.SelectedItem = itemToSelect;
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Depth-first search that returns the first row whose parsed id equals the given one.
        /// </summary>
        private TreeGridItem FindTreeItem(TreeGridItem item, Guid guid)
        {
            if (GetId(item) == guid)
                return item;

            foreach (var child in item.Children)
            {
                var found = FindTreeItem(child as TreeGridItem, guid);
                if (found != null)
                    return found;
            }

            return null;
        }

        // Same as FindTreeItem but records every ancestor on the path to the match so the caller
        // can expand them before selecting it.
        private TreeGridItem FindTreeItemWithPath(TreeGridItem item, Guid guid, List<TreeGridItem> path)
        {
            // A match is returned before it is added to the path, so the path holds only its
            // ancestors, starting with the row the search began at.
            if (GetId(item) == guid)
                return item;

            // Each row is pushed before its children are searched and popped when none of them
            // match. For a match at top → A → B, the path ends as [top, A].
            path.Add(item);
            foreach (var child in item.Children)
            {
                var found = FindTreeItemWithPath(child as TreeGridItem, guid, path);
                if (found != null)
                    return found;
            }
            path.RemoveAt(path.Count - 1);
            return null;
        }

        #region get images

        /// <summary>
        /// Picks the icon for a top-level table row from its table code, then sizes it through the
        /// shared cache.
        /// </summary>
        private static Eto.Drawing.Image GetImageForTableTCode(uint tcode)
        {
            Eto.Drawing.Icon icon;
            switch (tcode)
            {
                case TcodeBitmapTable:
                    icon = Audit3dmFileIcons.BitmapIcon;
                    break;
                case TcodeDimStyleTable:
                    icon = Audit3dmFileIcons.DimensionIcon;
                    break;
                case TcodeFontTable:
                    icon = Audit3dmFileIcons.TextIcon;
                    break;
                case TcodeGroupTable:
                    icon = Audit3dmFileIcons.GroupIcon;
                    break;
                case TcodeHatchPatternTable:
                    icon = Audit3dmFileIcons.HatchPatternIcon;
                    break;
                case TcodeHistoryRecordTable:
                    icon = Audit3dmFileIcons.HistoryTableIcon;
                    break;
                case TcodeInstanceDefinitionTable:
                    icon = Audit3dmFileIcons.InstanceDefinitionTableIcon;
                    break;
                case TcodeLayerTable:
                    icon = Audit3dmFileIcons.LayersIcon;
                    break;
                case TcodeLightTable:
                    icon = Audit3dmFileIcons.LightIcon;
                    break;
                case TcodeLinetypeTable:
                    icon = Audit3dmFileIcons.LineTypeIcon;
                    break;
                case TcodeMaterialTable:
                    icon = Audit3dmFileIcons.MaterialIcon;
                    break;
                case TcodeObjectTable:
                    icon = Audit3dmFileIcons.ObjectTableIcon;
                    break;
                case TcodeLayoutTable:
                    icon = Audit3dmFileIcons.LayoutGroupIcon;
                    break;
                case TcodeUserTable:
                    icon = Audit3dmFileIcons.UserTextIcon;
                    break;
                case TcodeMarkupTable:
                    icon = Audit3dmFileIcons.MarkupIcon;
                    break;
                case TcodeTextureMappingTable:
                    icon = Audit3dmFileIcons.TextureIcon;
                    break;
                case TcodeSectionStyleTable:
                    icon = Audit3dmFileIcons.SectionStyleIcon;
                    break;
                default:
                    icon = Audit3dmFileIcons.Audit3dmFileIcon;
                    break;
            }
            return Sized(icon);
        }

        /// <summary>
        /// Maps each component type to an icon at IconSize. Several types share an icon, and any
        /// type without a case falls back to DefaultImage.
        /// </summary>
        private static Eto.Drawing.Image GetImageForComponentType(ModelComponentType componentType)
        {
            switch (componentType)
            {
                case ModelComponentType.Unset: return Audit3dmFileIcons.Audit3dmFileIcon.WithSize(IconSize);
                case ModelComponentType.Image: return Audit3dmFileIcons.BitmapIcon.WithSize(IconSize);
                case ModelComponentType.TextureMapping: return Audit3dmFileIcons.TextureIcon.WithSize(IconSize);
                case ModelComponentType.Material: return Audit3dmFileIcons.MaterialIcon.WithSize(IconSize);
                case ModelComponentType.LinePattern: return Audit3dmFileIcons.LineTypeIcon.WithSize(IconSize);
                case ModelComponentType.Layer: return Audit3dmFileIcons.LayersIcon.WithSize(IconSize);
                case ModelComponentType.Group: return Audit3dmFileIcons.GroupIcon.WithSize(IconSize);
                case ModelComponentType.TextStyle: return Audit3dmFileIcons.TextIcon.WithSize(IconSize);
                case ModelComponentType.DimStyle: return Audit3dmFileIcons.DimensionIcon.WithSize(IconSize);
                case ModelComponentType.RenderLight: return Audit3dmFileIcons.LightIcon.WithSize(IconSize);
                case ModelComponentType.HatchPattern: return Audit3dmFileIcons.HatchPatternIcon.WithSize(IconSize);
                case ModelComponentType.InstanceDefinition: return Audit3dmFileIcons.InstanceDefinitionTableIcon.WithSize(IconSize);
                case ModelComponentType.Markup: return Audit3dmFileIcons.MarkupIcon.WithSize(IconSize);
                case ModelComponentType.ModelGeometry: return Audit3dmFileIcons.ObjectTableIcon.WithSize(IconSize);
                case ModelComponentType.LayoutDetail: return Audit3dmFileIcons.LayoutGroupIcon.WithSize(IconSize);
                case ModelComponentType.HistoryRecord: return Audit3dmFileIcons.HistoryTableIcon.WithSize(IconSize);
                case ModelComponentType.RenderContent: return Audit3dmFileIcons.MaterialIcon.WithSize(IconSize);
                case ModelComponentType.EmbeddedFile: return Audit3dmFileIcons.BitmapIcon.WithSize(IconSize);
                case ModelComponentType.ObsoleteValue: return Audit3dmFileIcons.Audit3dmFileIcon.WithSize(IconSize);
                case ModelComponentType.SectionStyle: return Audit3dmFileIcons.SectionStyleIcon.WithSize(IconSize);
                case ModelComponentType.Mixed: return Audit3dmFileIcons.Audit3dmFileIcon.WithSize(IconSize);
                default: return DefaultImage;
            }
        }

        /// <summary>
        /// Maps each object type to an icon at IconSize. Sub-object types such as mesh vertices and
        /// brep loops use the generic file icon, and types without a case fall back to
        /// DefaultImage.
        /// </summary>
        private static Eto.Drawing.Image GetImageForObjectType(ObjectType objectType)
        {
            switch (objectType)
            {
                case ObjectType.Annotation: return Audit3dmFileIcons.AnnotationIcon.WithSize(IconSize);
                case ObjectType.Brep: return Audit3dmFileIcons.BRepIcon.WithSize(IconSize);
                case ObjectType.BrepLoop: return Audit3dmFileIcons.Audit3dmFileIcon.WithSize(IconSize);
                case ObjectType.Cage: return Audit3dmFileIcons.CageIcon.WithSize(IconSize);
                case ObjectType.ClipPlane: return Audit3dmFileIcons.ClipPlaneIcon.WithSize(IconSize);
                case ObjectType.Curve: return Audit3dmFileIcons.CurveIcon.WithSize(IconSize);
                case ObjectType.Detail: return Audit3dmFileIcons.DetailIcon.WithSize(IconSize);
                case ObjectType.Extrusion: return Audit3dmFileIcons.ExtrusionIcon.WithSize(IconSize);
                case ObjectType.Hatch: return Audit3dmFileIcons.HatchPatternIcon.WithSize(IconSize);
                case ObjectType.InstanceDefinition: return Audit3dmFileIcons.InstanceDefinitionTableIcon.WithSize(IconSize);
                case ObjectType.InstanceReference: return Audit3dmFileIcons.InstanceDefinitionTableIcon.WithSize(IconSize);
                case ObjectType.Light: return Audit3dmFileIcons.LightIcon.WithSize(IconSize);
                case ObjectType.Mesh: return Audit3dmFileIcons.MeshIcon.WithSize(IconSize);
                case ObjectType.MeshVertex: return Audit3dmFileIcons.Audit3dmFileIcon.WithSize(IconSize);
                case ObjectType.MeshEdge: return Audit3dmFileIcons.Audit3dmFileIcon.WithSize(IconSize);
                case ObjectType.MeshFace: return Audit3dmFileIcons.Audit3dmFileIcon.WithSize(IconSize);
                case ObjectType.MorphControl: return Audit3dmFileIcons.CageIcon.WithSize(IconSize);
                case ObjectType.Phantom: return Audit3dmFileIcons.Audit3dmFileIcon.WithSize(IconSize);
                case ObjectType.Point: return Audit3dmFileIcons.PointIcon.WithSize(IconSize);
                case ObjectType.PointSet: return Audit3dmFileIcons.PointCloudIcon.WithSize(IconSize);
                case ObjectType.SubD: return Audit3dmFileIcons.SubDIcon.WithSize(IconSize);
                case ObjectType.Surface: return Audit3dmFileIcons.SurfaceIcon.WithSize(IconSize);
                case ObjectType.TextDot: return Audit3dmFileIcons.TextDotIcon.WithSize(IconSize);
                default: return DefaultImage;
            }
        }

        #endregion

        #region logging



        /// <summary>
        /// Joins a row's values into one comma-separated string for log messages. Other items fall
        /// back to their ToString.
        /// </summary>
        string GetDescription(ITreeGridItem item)
        {
            var treeItem = item as TreeGridItem;
            return treeItem != null ? Convert.ToString(string.Join(", ", treeItem.Values.Select(r => Convert.ToString(r)))) : Convert.ToString(item);
        }

        /// <summary>
        /// Attaches the grid's handlers. Most of them only log, but the selection handlers pass the
        /// selected row's id to the view model, and the first header-click handler opens the
        /// size-format menu.
        /// </summary>
        void LogEvents(TreeGridView control)
        {
            control.Activated += (sender, e) =>
            {
                Log.Write(control, "Activated, Item: {0}", GetDescription(e.Item));
            };
            // Both selection events send the same id with this view as the source, which
            // OnSelectedEntryChanged ignores. A cleared selection is sent as null.
            control.SelectionChanged += (a, b) =>
            {
                Log.Write(control, "SelectionChanged, Rows: {0}", string.Join(", ", control.SelectedRows.Select(r => r.ToString())));
                if (control.SelectedItem != null)
                    ViewModel?.SetSelectedEntry(GetId(control.SelectedItem), this);
                else
                    ViewModel?.SetSelectedEntry(null, this);
            };
            control.SelectedItemChanged += (a, b) =>
            {
                Log.Write(control, "SelectedItemChanged, Item: {0}", control.SelectedItem != null ? GetDescription(control.SelectedItem) : "<none selected>");
                if (control.SelectedItem != null)
                    ViewModel?.SetSelectedEntry(GetId(control.SelectedItem), this);
                else
                    ViewModel?.SetSelectedEntry(null, this);
            };
            // Only a click on the size column's header opens the format menu; clicks on the other
            // headers are just logged by the handler further down.
            control.ColumnHeaderClick += (sender, e) =>
            {
                Log.Write(control, $"Column Header Clicked");
                if (e.Column == m_sizeColumn)
                {
                    var contextMenu = CreateSizeFormatContextMenu();
                    contextMenu.Show();
                }
            };
            control.Expanding += (sender, e) =>
            {
                Log.Write(control, "Expanding, Item: {0}", GetDescription(e.Item));
            };
            control.Expanded += (sender, e) =>
            {
                Log.Write(control, "Expanded, Item: {0}", GetDescription(e.Item));
            };
            control.Collapsing += (sender, e) =>
            {
                Log.Write(control, "Collapsing, Item: {0}", GetDescription(e.Item));
            };
            control.Collapsed += (sender, e) =>
            {
                Log.Write(control, "Collapsed, Item: {0}", GetDescription(e.Item));
            };
            // A second header-click handler that logs which column was clicked, for every column.
            control.ColumnHeaderClick += (sender, e) =>
            {
                Log.Write(control, "Column Header Clicked: {0}", e.Column);
            };

        }

        #endregion

    }
}
