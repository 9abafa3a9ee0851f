/*
 * Wraps a native insert-command argument set in a managed object and uses it to show the block
 * properties dialog from native code. InsertCommandArguments holds a pointer to the native
 * arguments. Each property getter reads through that pointer and each setter writes to it, so the
 * string fields only cache the last value read or written. ShowBlockProperties exposes a callback
 * that wraps the pointer it receives without taking ownership and builds a view model and modal
 * dialog over it. When the dialog returns success, the callback copies the edited settings back
 * into the same native arguments.
 */
using System;
using System.Runtime.InteropServices;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Forms;
using Rhino.UI.Runtime;
using Commands.ViewModels;
using Commands.UI;

namespace Commands.Commands
{
  /// <summary>
  /// Owns its native argument object unless built with autoDelete false; in that case Dispose and
  /// the finalizer leave the native object alone.
  /// </summary>
  class InsertCommandArguments : IDisposable
  {
    #region members
    /// <summary>
    /// Cached copies of the string settings. Each getter refreshes its field from the native object
    /// before returning it, so the fields are never the source of a value.
    /// </summary>
    string m_block_name;
    string m_block_description;
    string m_url;
    string m_url_description;
    string m_source_archive;

    /// <summary>
    /// Handle to the native arguments, set to zero once they are deleted.
    /// </summary>
    IntPtr m_pointer;
    /// <summary>
    /// Defaults to true, so objects made by the public constructors delete the native arguments
    /// they allocate.
    /// </summary>
    bool m_auto_delete = true;
    #endregion

    public InsertCommandArguments()
    {
      // The same native constructor serves the copy constructor; here a zero source pointer is
      // passed.
      m_pointer = UnsafeNativeMethods.CRhinoInsertCommandArgs_New(IntPtr.Zero);
    }
    
    /// <summary>
    /// Wraps an existing native object. With autoDelete false, the caller keeps ownership and
    /// disposal leaves the object alive.
    /// </summary>
    internal InsertCommandArguments(IntPtr pointer, bool autoDelete)
    {
      m_pointer = pointer;
      m_auto_delete = autoDelete;
    }

    /// <summary>
    /// Copy constructor: builds a new native object from the source's pointer. This instance owns
    /// it, because m_auto_delete keeps its default of true.
    /// </summary>
    public InsertCommandArguments(InsertCommandArguments source)
    {
      if (source == null)
        throw new System.ArgumentException("source can not be null");

      var srcPointer = source.ConstPointer;
      m_pointer = UnsafeNativeMethods.CRhinoInsertCommandArgs_New(srcPointer);
    }

    /// <summary>
    /// Copies the source's native settings into this object's existing native arguments, keeping
    /// this object's pointer.
    /// </summary>
    public void CopyFrom(InsertCommandArguments source)
    {
      if (source == null)
        throw new System.ArgumentException("source can not be null");

      var srcPointer = source.ConstPointer;
      var destPointer = NonConstPointer;
      UnsafeNativeMethods.CRhinoInsertCommandArgs_CopyFrom(srcPointer, destPointer);
    }

    public void Dispose()
    {
      Dispose(true);
    }

    /// <summary>
    /// The finalizer runs the same deletion path, so an owned native object is freed even if
    /// Dispose is never called.
    /// </summary>
    ~InsertCommandArguments()
    {
      Dispose(false);
    }

    /// <summary>
    /// The disposing flag is not consulted; ownership alone decides whether the native object is
    /// deleted and the pointer zeroed.
    /// </summary>
    public virtual void Dispose(bool diposing)
    {
      if (!m_auto_delete)
        return;

      UnsafeNativeMethods.CRhinoInsertCommandArgs_Delete(NonConstPointer);
      m_pointer = IntPtr.Zero;
    }

    /// <summary>
    /// These values travel to the native side as integers; the InsertAs getter maps any integer
    /// outside 0 to 2 back to Block.
    /// </summary>
    public enum InsertAsMode : int
    {
      Block = 0,
      ObjectsInGroup = 1,
      Objects = 2,
    };

    /// <summary>
    /// Every string property works the same way. The getter asks the native side to fill a
    /// StringHolder, caches its text in the field, and returns it; the setter caches the value and
    /// writes it through. The using block releases the holder after each read.
    /// </summary>
    public string BlockName
    {
      get
      {
        var ptrAny = ConstPointer;
        using (var sh = new Rhino.Runtime.InteropWrappers.StringHolder())
        {
          var ptrSh = sh.NonConstPointer();
          UnsafeNativeMethods.CRhinoInsertCommandArgs_GetString(ptrAny, ptrSh, UnsafeNativeMethods.InsertCommandArgsStringConsts.BlockName);
          m_block_name = sh.ToString();
        }
        return m_block_name;
      }

      set
      {
        m_block_name = value;
        UnsafeNativeMethods.CRhinoInsertCommandArgs_SetString(NonConstPointer, m_block_name, UnsafeNativeMethods.InsertCommandArgsStringConsts.BlockName);
      }
    }

    public string BlockDescription
    {
      get
      {
        var ptrAny = ConstPointer;
        using (var sh = new Rhino.Runtime.InteropWrappers.StringHolder())
        {
          var ptrSh = sh.NonConstPointer();
          UnsafeNativeMethods.CRhinoInsertCommandArgs_GetString(ptrAny, ptrSh, UnsafeNativeMethods.InsertCommandArgsStringConsts.BlockDescription);
          m_block_description = sh.ToString();
        }
        return m_block_description;
      }

      set
      {
        m_block_description = value;
        UnsafeNativeMethods.CRhinoInsertCommandArgs_SetString(NonConstPointer, m_block_description, UnsafeNativeMethods.InsertCommandArgsStringConsts.BlockDescription);
      }
    }

    public string Url
    {
      get
      {
        var ptrAny = ConstPointer;
        using (var sh = new Rhino.Runtime.InteropWrappers.StringHolder())
        {
          var ptrSh = sh.NonConstPointer();
          UnsafeNativeMethods.CRhinoInsertCommandArgs_GetString(ptrAny, ptrSh, UnsafeNativeMethods.InsertCommandArgsStringConsts.Url);
          m_url = sh.ToString();
        }
        return m_url;
      }

      set
      {
        m_url = value;
        UnsafeNativeMethods.CRhinoInsertCommandArgs_SetString(NonConstPointer, m_url, UnsafeNativeMethods.InsertCommandArgsStringConsts.Url);
      }
    }

    public string UrlDescription
    {
      get
      {
        var _const_ptr = ConstPointer;
        using (var sh = new Rhino.Runtime.InteropWrappers.StringHolder())
        {
          var ptrSh = sh.NonConstPointer();
          UnsafeNativeMethods.CRhinoInsertCommandArgs_GetString(_const_ptr, ptrSh, UnsafeNativeMethods.InsertCommandArgsStringConsts.UrlDescription);
          m_url_description = sh.ToString();
        }
        return m_url_description;
      }

      set
      {
        m_url_description = value;
        UnsafeNativeMethods.CRhinoInsertCommandArgs_SetString(NonConstPointer, m_url_description, UnsafeNativeMethods.InsertCommandArgsStringConsts.UrlDescription);
      }
    }

    public string SourceArchive
    {
      get
      {
        var ptrAny = ConstPointer;
        using (var sh = new Rhino.Runtime.InteropWrappers.StringHolder())
        {
          var ptrSh = sh.NonConstPointer();
          UnsafeNativeMethods.CRhinoInsertCommandArgs_GetString(ptrAny, ptrSh, UnsafeNativeMethods.InsertCommandArgsStringConsts.SourceArchive);
          m_source_archive = sh.ToString();
        }
        return m_source_archive;
      }

      set
      {
        m_source_archive = value;
        UnsafeNativeMethods.CRhinoInsertCommandArgs_SetString(NonConstPointer, m_source_archive, UnsafeNativeMethods.InsertCommandArgsStringConsts.SourceArchive);
      }
    }

    public bool DroppingFileOnRhino
    {
      // Each Boolean getter passes false as the native default argument.
      get { return UnsafeNativeMethods.CRhinoInsertCommandArgs_GetBool(ConstPointer, false, UnsafeNativeMethods.InsertCommandArgsBoolConsts.DroppingFileOnRhino); }

      set { UnsafeNativeMethods.CRhinoInsertCommandArgs_SetBool(NonConstPointer, value, UnsafeNativeMethods.InsertCommandArgsBoolConsts.DroppingFileOnRhino);  }
    }

    public bool InsertSourceArchive
    {
      get { return UnsafeNativeMethods.CRhinoInsertCommandArgs_GetBool(ConstPointer, false, UnsafeNativeMethods.InsertCommandArgsBoolConsts.InsertSourceArchive); }

      set { UnsafeNativeMethods.CRhinoInsertCommandArgs_SetBool(NonConstPointer, value, UnsafeNativeMethods.InsertCommandArgsBoolConsts.InsertSourceArchive);   }
    }

    public bool PromptInsertionPoint
    {
      get { return UnsafeNativeMethods.CRhinoInsertCommandArgs_GetBool(ConstPointer, false, UnsafeNativeMethods.InsertCommandArgsBoolConsts.PromptInsertionPoint); }

      set { UnsafeNativeMethods.CRhinoInsertCommandArgs_SetBool(NonConstPointer, value, UnsafeNativeMethods.InsertCommandArgsBoolConsts.PromptInsertionPoint); }
    }

    public bool PromptRotation
    {
      get { return UnsafeNativeMethods.CRhinoInsertCommandArgs_GetBool(ConstPointer, false, UnsafeNativeMethods.InsertCommandArgsBoolConsts.PromptRotation); }

      set { UnsafeNativeMethods.CRhinoInsertCommandArgs_SetBool(NonConstPointer, value, UnsafeNativeMethods.InsertCommandArgsBoolConsts.PromptRotation); }
    }

    public bool PromptScale
    {
      get { return UnsafeNativeMethods.CRhinoInsertCommandArgs_GetBool(ConstPointer, false, UnsafeNativeMethods.InsertCommandArgsBoolConsts.PromptScale); }

      set { UnsafeNativeMethods.CRhinoInsertCommandArgs_SetBool(NonConstPointer, value, UnsafeNativeMethods.InsertCommandArgsBoolConsts.PromptScale); }
    }

    public bool SkipNestedLinkedDefinitions
    {
      get { return UnsafeNativeMethods.CRhinoInsertCommandArgs_GetBool(ConstPointer, false, UnsafeNativeMethods.InsertCommandArgsBoolConsts.SkipNestedLinkedDefinitions); }

      set { UnsafeNativeMethods.CRhinoInsertCommandArgs_SetBool(NonConstPointer, value, UnsafeNativeMethods.InsertCommandArgsBoolConsts.SkipNestedLinkedDefinitions); }
    }

    public bool UniformlyScale
    {
      get { return UnsafeNativeMethods.CRhinoInsertCommandArgs_GetBool(ConstPointer, false, UnsafeNativeMethods.InsertCommandArgsBoolConsts.UniformlyScale); }

      set { UnsafeNativeMethods.CRhinoInsertCommandArgs_SetBool(NonConstPointer, value, UnsafeNativeMethods.InsertCommandArgsBoolConsts.UniformlyScale); }
    }

    public InsertAsMode InsertAs {
      get
      {
        int val = UnsafeNativeMethods.CRhinoInsertCommandArgs_GetInt(ConstPointer, (int)InsertAsMode.Block, UnsafeNativeMethods.InsertCommandArgsIntConsts.InsertAs);
        // For example, a stored 2 is returned as Objects, while a stored 5 or -1 comes back as
        // Block, the same value passed as the default.
        return (InsertAsMode)(val >= 0 && val <= (int)InsertAsMode.Objects ? val : (int)InsertAsMode.Block);
      }

      set { UnsafeNativeMethods.CRhinoInsertCommandArgs_SetInt(NonConstPointer, (int)value, UnsafeNativeMethods.InsertCommandArgsIntConsts.InsertAs); }
    }

    public Rhino.DocObjects.InstanceDefinitionLayerStyle LayerStyle
    {
      get
      {
        int val = UnsafeNativeMethods.CRhinoInsertCommandArgs_GetInt(ConstPointer, (int)Rhino.DocObjects.InstanceDefinitionLayerStyle.None, UnsafeNativeMethods.InsertCommandArgsIntConsts.LayerStyle);
        // Out-of-range values fall back to Active, not to the None value passed as the native
        // default.
        return (0 <= val && val <= (int)Rhino.DocObjects.InstanceDefinitionLayerStyle.Reference) ? (Rhino.DocObjects.InstanceDefinitionLayerStyle)val : Rhino.DocObjects.InstanceDefinitionLayerStyle.Active;
      }

      set { UnsafeNativeMethods.CRhinoInsertCommandArgs_SetInt(NonConstPointer, (int)value, UnsafeNativeMethods.InsertCommandArgsIntConsts.LayerStyle); }
    }

    public Rhino.DocObjects.InstanceDefinitionUpdateType UpdateType
    {
      get
      {
        int val = UnsafeNativeMethods.CRhinoInsertCommandArgs_GetInt(ConstPointer, (int)Rhino.DocObjects.InstanceDefinitionUpdateType.Static, UnsafeNativeMethods.InsertCommandArgsIntConsts.UpdateType);
        // Only zero, Linked and LinkedAndEmbedded pass through unchanged; any other stored integer
        // is reported as Static.
        return (val == 0 || val == (int)Rhino.DocObjects.InstanceDefinitionUpdateType.Linked || val == (int)Rhino.DocObjects.InstanceDefinitionUpdateType.LinkedAndEmbedded) ? (Rhino.DocObjects.InstanceDefinitionUpdateType)val : Rhino.DocObjects.InstanceDefinitionUpdateType.Static;
      }

      set { UnsafeNativeMethods.CRhinoInsertCommandArgs_SetInt(NonConstPointer, (int)value, UnsafeNativeMethods.InsertCommandArgsIntConsts.UpdateType);}
    }

    public uint DocumentId
    {
      // Read and written through the native document serial number calls as an unsigned integer.
      get { return UnsafeNativeMethods.CRhinoInsertCommandArgs_DocSerialNumber(ConstPointer); }

      set { UnsafeNativeMethods.CRhinoInsertCommandArgs_SetDocSerialNumber(NonConstPointer, value); }
    }

    public Rhino.Geometry.Point3d InsertionPoint
    {
      get
      {
        var ptr = ConstPointer;
        // Starts as Point3d.Unset, so if the native call leaves rc unchanged the caller gets an
        // unset point rather than the origin.
        Rhino.Geometry.Point3d rc = Rhino.Geometry.Point3d.Unset;
        UnsafeNativeMethods.CRhinoInsertCommandArgs_GetPoint(ptr, ref rc, UnsafeNativeMethods.InsertCommandArgsPointConsts.InsertionPoint);
        return rc;
      }

      set { UnsafeNativeMethods.CRhinoInsertCommandArgs_SetPoint(NonConstPointer, value, UnsafeNativeMethods.InsertCommandArgsPointConsts.InsertionPoint); }
    }
    
    public Rhino.Geometry.Point3d Scale
    {
      get
      {
        var ptr = ConstPointer;
        // Uses the same native point accessor as InsertionPoint, selected by a different constant,
        // and starts Unset for the same reason.
        Rhino.Geometry.Point3d scale = Rhino.Geometry.Point3d.Unset;
        UnsafeNativeMethods.CRhinoInsertCommandArgs_GetPoint(ptr, ref scale, UnsafeNativeMethods.InsertCommandArgsPointConsts.Scale);
        return scale;
      }

      set { UnsafeNativeMethods.CRhinoInsertCommandArgs_SetPoint(NonConstPointer, value, UnsafeNativeMethods.InsertCommandArgsPointConsts.Scale); }
    }

    public Guid BlockId
    {
      get { return UnsafeNativeMethods.CRhinoInsertCommandArgs_GetBlockId(ConstPointer);  }

      set { UnsafeNativeMethods.CRhinoInsertCommandArgs_SetBlockId(NonConstPointer, value);  }
    }

    public double RotationAngle
    {
      get { return UnsafeNativeMethods.CRhinoInsertCommandArgs_GetRotation(ConstPointer); }
      set { UnsafeNativeMethods.CRhinoInsertCommandArgs_SetRotation(NonConstPointer, value); }
    }

    /// <summary>
    /// Read as an integer setting, with zero as the native default.
    /// </summary>
    public int AttributeValueCount => UnsafeNativeMethods.CRhinoInsertCommandArgs_GetInt(ConstPointer, 0, UnsafeNativeMethods.InsertCommandArgsIntConsts.AttributeValueCount);

    /// <summary>
    /// Reads one entry of the indexed attribute-value string list; a null result becomes an empty
    /// string.
    /// </summary>
    public string GetAttributeValue(int index)
    {
      var arg = ConstPointer;
      using (var sh_attr_value = new Rhino.Runtime.InteropWrappers.StringHolder())
      {
        var ptr_sh_attr_value = sh_attr_value.NonConstPointer();
        UnsafeNativeMethods.CRhinoInsertCommandArgs_GetStringWithIndex(arg, ptr_sh_attr_value, UnsafeNativeMethods.InsertCommandArgsStringConsts.AttributeValues, index);
        return sh_attr_value.ToString() ?? string.Empty;
      }
    }

    /// <summary>
    /// Writes the value under the AttributeValues constant with no index, unlike the indexed read
    /// in GetAttributeValue; null is stored as an empty string.
    /// </summary>
    public void AddAttributeValue(string value) => UnsafeNativeMethods.CRhinoInsertCommandArgs_SetString(
          NonConstPointer,
          value ?? string.Empty,
          UnsafeNativeMethods.InsertCommandArgsStringConsts.AttributeValues);

    #region non-const properties
    /// <summary>
    /// Both pointer properties return the same handle; the two names only mark whether a call reads
    /// or writes.
    /// </summary>
    internal IntPtr NonConstPointer => m_pointer;
    #endregion

    #region const properties
    ///<summary>Const pointer</summary>
    internal IntPtr ConstPointer => m_pointer;
    #endregion
  }

  class ShowBlockProperties
  {
    /// <summary>
    /// The signature native code calls, with a parent window handle and the arguments pointer; the
    /// int return carries the dialog's Result.
    /// </summary>
    internal delegate int ShowBlockPropertiesCallback(IntPtr hWndParent, IntPtr argsPointer);
    /// <summary>
    /// The delegate is held in a static field, so it stays reachable as long as the type is loaded.
    /// </summary>
    internal static ShowBlockPropertiesCallback ShowBlockPropertiesWindow = OnShowBlockProperties;

    [MonoPInvokeCallback(typeof(ShowBlockPropertiesCallback))]
    private static int OnShowBlockProperties(IntPtr hWndParent, IntPtr argsPointer)
    {
      // Wrapped with autoDelete false, so disposing or finalizing this wrapper never deletes the
      // arguments the caller passed in.
      var insert_args = new InsertCommandArguments(argsPointer, false);
      var cmd_opts = new InsertInstanceCommandOptions(insert_args);
      var viewModel = new BlockPropertiesViewModel(cmd_opts.Document, String.Empty, cmd_opts, true);

      var dialog = BlockPropertiesPanel.CreateDialog(viewModel, false);
      // A zero parent handle places the dialog over Rhino's main window; otherwise the native
      // handle is converted into an Eto window.
      Window resultWindow = (hWndParent == IntPtr.Zero) 
                            ? RhinoEtoApp.MainWindow 
                            : PlatformServiceProvider.Service.GetEtoWindow(hWndParent);
      var res = dialog.ShowModal(resultWindow);

      // Only a Success result copies the view model's arguments back into insert_args, which
      // writes through the caller's native pointer.
      if (res == Result.Success)
        viewModel.CommandArgs.CopyTo(insert_args);

      // The Result value is returned as its integer for the native caller.
      return (int)res;
    }
  }
}
