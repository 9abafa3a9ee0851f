using System;
using System.Collections;
using System.Collections.Generic;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Rhino;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Render;
using Rhino.Runtime;

namespace IOComponents.Rhinoceros.Baker
{
	static class ModelContentTracking
	{
		/// <summary>
		/// Attempts to resolve the "source" of this model content from the Grasshopper
		/// source chain. The result should, be within the same RhinoDoc and GH Component
		/// as the "baker" component, allowing us to weakly link it's baked content with
		/// the instance that created it.
		/// </summary>
		/// <param name="document">The document</param>
		/// <param name="activeObject">The current document-owned IGH_ActiveObject (or Param)</param>
		public static bool TryGetAuthority(GH_Document document, IGH_InstanceDescription activeObject, out IList<Guid> authority)
		{
			// The list holds pairs of document id then object id, innermost first; a null document
			// contributes an empty id. For a param inside a cluster inside a definition it reads
			// [clusterDocId, paramId, outerDocId, clusterId].
			authority = new List<Guid>();

			while (activeObject is not null)
			{
				var activeObjectId = activeObject.InstanceGuid;
				var documentId = document?.DocumentID ?? Guid.Empty;

				// Work our way up the owner chain. The Param will have a Document Owner 
				// (the container the param is on), and the Document likely has a Document Owner
				// (the GH document/definition that holds it).

				var owner = document?.Owner; // Get the immediate owner

				if (owner is not null)
				{
					// Climbing to the owner's document moves up one nesting level; the loop ends
					// when a document has no owner.
					document = owner.OwnerDocument();
					activeObject = owner as IGH_InstanceDescription;
				}
				else
				{
					document = null;
					activeObject = null;
				}

				authority.Add(documentId);
				authority.Add(activeObjectId);
			}

			// True whenever the starting object was not null, since each pass adds two entries.
			return authority.Count > 0;
		}

		#region ModelComponent

		/// <summary>
		/// Gets this component's current document/instance based creation branch
		/// and creation author.
		/// </summary>
		/// <param name="component">The component to query.</param>
		/// <param name="authorityId">The builder component id that created this component instance.</param>
		/// <param name="branch">The document GH branch corresponding to this creation author.</param>
		public static bool TryGetTrackInfo(this CommonObject component, out string authorityId, out int branch)
		{
			// Rhino objects keep user data on their attributes, not on the object itself, so those
			// are read first.
			var userDictionary = (component as RhinoObject)?.Attributes.UserDictionary ?? component.UserDictionary;

			authorityId = null;
			branch = int.MinValue;

			if (userDictionary.TryGetString(ModelContentEnabler.TrackingKeyField, out string trackingValue))
			{
				// The stored record is "authority\nbranch"; a record without a newline yields only
				// the authority and leaves branch at int.MinValue, as does a branch that fails to
				// parse. Returns true whenever the key exists, even if unparsable.
				string[] split = trackingValue.Split('\n');

				if (split.Length > 0)
					authorityId = split[0];

				if (split.Length > 1)
					int.TryParse(split[1], out branch);

				return true;
			}

			return false;
		}

		/// <summary>
		/// Gets whether this component is tracked by the specified authority Id.
		/// </summary>
		/// <param name="component">The component to query.</param>
		/// <param name="record">The tracking authority record to query. This string can be partial, for example, when you supply
		/// just and instance Id, this function will return true if the component is tracked by the supplied instance.</param>
		public static bool IsTrackedBy(this CommonObject component, string record)
		{
			var userDictionary = (component as RhinoObject)?.Attributes.UserDictionary ?? component.UserDictionary;

			// Matching uses a like-pattern, so a partial record with wildcards can select content
			// from one instance across branches.
			return
				userDictionary.TryGetString(ModelContentEnabler.TrackingKeyField, out string value) &&
				Utility.LikeOperator(value, record);
		}

		/// <summary>
		/// Sets the tracking record of this component.
		/// </summary>
		/// <param name="component">The component to modify.</param>
		/// <param name="authorityId">The authority record to set</param>
		public static void SetTrackedBy(this CommonObject component, string authorityId)
		{
			var userDictionary = (component as RhinoObject)?.Attributes.UserDictionary ?? component.UserDictionary;

			// A null authority removes the tag rather than storing an empty value.
			if (authorityId is not null)
				userDictionary.Set(ModelContentEnabler.TrackingKeyField, authorityId);
			else
				userDictionary.Remove(ModelContentEnabler.TrackingKeyField);
		}

		#endregion

		#region RenderContent

		/// <summary>
		/// Gets this component's current document/instance based creation branch
		/// and creation author.
		/// </summary>
		/// <param name="content">The render content to query.</param>
		/// <param name="authorityId">The builder component id that created this component instance.</param>
		/// <param name="branch">The document GH branch corresponding to this creation author.</param>
		public static bool TryGetTrackInfo(this RenderContent content, out string authorityId, out int branch)
		{
			bool success;

			authorityId = null;
			branch = int.MinValue;

			// Same "authority\nbranch" layout as model components, stored in the content's field
			// list.
			if (content.Fields.TryGetValue(ModelContentEnabler.TrackingKeyField, out string trackingValue))
			{
				string[] split = trackingValue.Split('\n');

				if (split.Length > 0)
					authorityId = split[0];

				if (split.Length > 1)
					int.TryParse(split[1], out branch);

				success = true;
			}
			else
			{
				success = false;
			}

			return success;
		}

		/// <summary>
		/// Gets whether this render content is tracked by the specified authority Id.
		/// </summary>
		/// <param name="content">The render content to query.</param>
		/// <param name="authorityId">The tracking authority record to query. This string can be partial, for example, when you supply
		/// just and instance Id, this function will return true if the component is tracked by the supplied instance.</param>
		public static bool IsTrackedBy(this RenderContent content, string authorityId)
		{
			return
				content.Fields.TryGetValue(ModelContentEnabler.TrackingKeyField, out string value) &&
				Utility.LikeOperator(value, authorityId);
		}

		/// <summary>
		/// Sets the tracking record of this render content.
		/// </summary>
		/// <param name="content">The render content to modify.</param>
		/// <param name="authorityId">The authority record to set.</param>
		public static void SetTrackedBy(this RenderContent content, string authorityId)
		{
			if (authorityId is not null)
			{
				// Fields need Add for a new key and Set for an existing one, so presence is
				// checked first.
				if (content.Fields.ContainsField(ModelContentEnabler.TrackingKeyField))
					content.Fields.Set(ModelContentEnabler.TrackingKeyField, authorityId);
				else
					content.Fields.Add(ModelContentEnabler.TrackingKeyField, authorityId);
			}
			else
			{
				content.Fields.RemoveField(ModelContentEnabler.TrackingKeyField);
			}
		}

		#endregion

		#region RhinoView

		/// <summary>
		/// Gets this view's current document/instance based creation branch
		/// and creation author.
		/// </summary>
		/// <param name="view">The view to query.</param>
		/// <param name="authorityId">The builder component id that created this view instance.</param>
		/// <param name="branch">The document GH branch corresponding to this creation author.</param>
		public static bool TryGetTrackInfo(this RhinoView view, out string authorityId, out int branch)
		{
			bool success;

			authorityId = null;
			branch = int.MinValue;

			// Views keep the tag as a user string on their main viewport; a missing string returns
			// null and means untracked.
			if (view.MainViewport.GetUserString(ModelContentEnabler.TrackingKeyField) is string trackingValue)
			{
				string[] split = trackingValue.Split('\n');

				if (split.Length > 0)
					authorityId = split[0];

				if (split.Length > 1)
					int.TryParse(split[1], out branch);

				success = true;
			}
			else
			{
				success = false;
			}

			return success;
		}

		/// <summary>
		/// Gets whether this view is tracked by the specified authority Id.
		/// </summary>
		/// <param name="view">The view to query.</param>
		/// <param name="record">The tracking authority record to query. This string can be partial, for example, when you supply
		/// just and instance Id, this function will return true if the component is tracked by the supplied instance.</param>
		public static bool IsTrackedBy(this RhinoView view, string record)
		{
			return
				view.MainViewport.GetUserString(ModelContentEnabler.TrackingKeyField) is string trackingValue &&
				Utility.LikeOperator(trackingValue, record);
		}

		/// <summary>
		/// Sets this view's tracking info.
		/// </summary>
		/// <param name="view">The view to modify.</param>
		/// <param name="authorityId">The record to set.</param>
		public static void SetTrackedBy(this RhinoView view, string authorityId)
		{
			if (authorityId is not null)
				view.MainViewport.SetUserString(ModelContentEnabler.TrackingKeyField, authorityId);
			else
				view.MainViewport.DeleteUserString(ModelContentEnabler.TrackingKeyField);
		}

		#endregion

		/// <summary>
		/// Lookup is by exact type, so subclasses not listed here map to None.
		/// </summary>
		static readonly Dictionary<Type, ContentType> TypeMap = new Dictionary<Type, ContentType>()
		{
			{ typeof(RhinoObject),          ContentType.Objects },
			{ typeof(InstanceDefinition),   ContentType.InstanceDefinitions },
			{ typeof(DimensionStyle),       ContentType.DimensionStyles },
			{ typeof(Layer),                ContentType.Layers },
			{ typeof(Linetype),             ContentType.Linetypes },
			{ typeof(HatchPattern),         ContentType.HatchPatterns },
			{ typeof(Material),             ContentType.Materials },
			{ typeof(RenderMaterial),       ContentType.RenderMaterials },
			{ typeof(RenderEnvironment),    ContentType.RenderEnvironments },
			{ typeof(RenderTexture),        ContentType.RenderTextures },
			{ typeof(RhinoView),            ContentType.Viewports },
			{ typeof(RhinoPageView),        ContentType.Layouts },
		};

		private static ContentType ToContentType(Type type)
		{
			return TypeMap.TryGetValue(type, out var value) ? value : ContentType.None;
		}

		private static SortedList<int, IList>[] CreateContentArray()
		{
			// Thirteen slots, one per ContentType value from None upward; the loop relies on those
			// values being contiguous from zero.
			var arr = new SortedList<int, IList>[13];

			for (var value = ContentType.None; (int)value < arr.Length; value = (ContentType)((int)value + 1))
				arr[(int)value] = new SortedList<int, IList>();

			return arr;
		}

		private static void AddContent<T>(Dictionary<string, (bool Changed, SortedList<int, IList>[] Items)> sources, string id, ContentType type, int branch, T value)
		{
			if (!sources.TryGetValue(id, out var source))
				sources.Add(id, source = (Changed: false, Items: CreateContentArray()));

			if (!source.Items[(int)type].TryGetValue(branch, out var list))
				source.Items[(int)type].Add(branch, list = new List<T>());

			list.Add(value);
		}

		private static void CollectModelComponents<T>(
			Dictionary<string, (bool Changed, SortedList<int, IList>[] Items)> sources, IEnumerable<T> table) where T : ModelComponent
		{
			var type = ToContentType(typeof(T));

			foreach (var value in table)
			{
				// Content from linked or worksession files is skipped, since only this model's
				// content can be rewritten.
				if (value.IsReference)
					continue;

				if (value.TryGetTrackInfo(out var authorityId, out var branch))
					AddContent(sources, authorityId, type, branch, value);
			}
		}

		private static void CollectRenderContent<T>(
			Dictionary<string, (bool Changed, SortedList<int, IList>[] Items)> sources, IEnumerable<T> table) where T : RenderContent
		{
			var type = ToContentType(typeof(T));

			foreach (var value in table)
			{
				if (value.IsReference())
					continue;

				if (value.TryGetTrackInfo(out var authorityId, out var branch))
					AddContent(sources, authorityId, type, branch, value);
			}
		}

		private static void CollectModelViews<T>(
			Dictionary<string, (bool Changed, SortedList<int, IList>[] Items)> sources, IEnumerable<T> table) where T : RhinoView
		{
			var type = ToContentType(typeof(T));

			foreach (var value in table)
			{
				if (value.TryGetTrackInfo(out var authorityId, out var branch))
					AddContent(sources, authorityId, type, branch, value);
			}
		}

		public static Dictionary<string, (bool Changed, SortedList<int, IList>[] Items)> CollectTrackedContent(RhinoDoc document)
		{
			var sources = new Dictionary<string, (bool Changed, SortedList<int, IList>[] Items)>();

			// Result maps each authority record to its content, split by content type and then by
			// branch; untagged content is left out.
			CollectModelComponents(sources, document.Manifest.OfType<RhinoObject>());
			CollectModelComponents(sources, document.Manifest.OfType<InstanceDefinition>());
			CollectModelComponents(sources, document.Manifest.OfType<DimensionStyle>());
			CollectModelComponents(sources, document.Manifest.OfType<Layer>());
			CollectModelComponents(sources, document.Manifest.OfType<Linetype>());
			CollectModelComponents(sources, document.Manifest.OfType<HatchPattern>());

			CollectRenderContent(sources, document.RenderMaterials);
			CollectRenderContent(sources, document.RenderEnvironments);
			CollectRenderContent(sources, document.RenderTextures);

			// Standard views and layouts are gathered separately so they land under Viewports and
			// Layouts respectively.
			CollectModelViews(sources, document.Views.GetStandardRhinoViews());
			CollectModelViews(sources, document.Views.GetPageViews());

			return sources;
		}
	}
}
