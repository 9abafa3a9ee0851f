Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace StringComponents
    ''' <summary>
    ''' Grasshopper component that joins two item inputs, A and B, into one string output. It
    ''' implements IGH_InitCodeAware, so text typed when the component is placed on the canvas can
    ''' seed input B.
    ''' </summary>
    Public Class Component_Concatenate
        Inherits GH_Component
        Implements IGH_InitCodeAware
        Public Sub New()
            ' The arguments are name, nickname, description, category and subcategory. The last
            ' two file the component under Sets > Strings, next to the other classes in this
            ' namespace.
            MyBase.New("Concatenate", "Concat", "Concatenate two Strings", "Sets", "Strings")
        End Sub
        ''' <summary>
        ''' Init code typed when placing the component is assigned to input B, at index 1.
        ''' </summary>
        Public Overloads Sub SetInitCode(ByVal code As String) Implements IGH_InitCodeAware.SetInitCode
            ' Parses a string to fill out default values.
            AssignInitCodeToInputParameter(1, code)
        End Sub
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Concatenation
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Grasshopper uses this ID to match saved documents to this component, so it must
                ' never change.
                Return New Guid("{01CBD6E3-CCBE-4c24-BAEB-46E10553E18B}")
            End Get
        End Property
        ''' <summary>
        ''' SolveInstance reads inputs by position, so A must stay at index 0 and B at index 1,
        ''' which is also the index that SetInitCode targets. No access argument is given, so each
        ''' input uses item access and SolveInstance runs once per matched pair of items.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_StringParam("Start", "A", "String to append to.")
            pManager.Register_StringParam("End", "B", "String to append.")
        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.Register_StringParam("Result", "R", "Resulting string consisting of A+B")
        End Sub
        ''' <summary>
        ''' Both inputs must yield data. If either GetData call returns False, the method returns
        ''' before SetData, and this iteration has no Result.
        ''' </summary>
        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            Dim start As String = Nothing
            Dim [end] As String = Nothing

            If DA.GetData(0, start) = False Then Return
            If DA.GetData(1, [end]) = False Then
                Return
            End If
            ' String.Format renders a null argument as empty, so a null operand yields the other
            ' string alone. For example, "ab" and "cd" give "abcd".
            DA.SetData(0, String.Format("{0}{1}", start, [end]))
        End Sub
    End Class


    ''' <summary>
    ''' Component that takes one string and writes its upper case form and its lower case form to
    ''' two separate outputs in a single pass.
    ''' </summary>
    Public Class Component_CaseString
        Inherits GH_Component
        Public Sub New()
            MyBase.New("String Case", "Case", "Change the Casing of a String", "Sets", "Strings")
        End Sub
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                ' Or combines the primary tier with the obscure flag, so both settings apply to
                ' this component's placement.
                Return GH_Exposure.primary Or GH_Exposure.obscure
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_StringCasing
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{BDD2A14A-1302-4152-A484-7198716D1A11}")
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_StringParam("String", "S", "String to operate on.")
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            ' SolveInstance writes to these outputs by index, so U must stay first and L second.
            pManager.Register_StringParam("Upper Case", "U", "Upper case representation of S")
            pManager.Register_StringParam("Lower Case", "L", "Lower case representation of S")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            Dim str As String = Nothing
            ' When S has no usable item, GetData fails and neither U nor L is set for this
            ' iteration.
            If DA.GetData(0, str) = False Then Exit Sub
            ' A null string produces no outputs.
            If str Is Nothing Then Exit Sub

            ' Invariant casing gives the same result whatever the system culture is.
            DA.SetData(0, str.ToUpperInvariant())
            DA.SetData(1, str.ToLowerInvariant())
        End Sub
    End Class

    ''' <summary>
    ''' Component that replaces every occurrence of F in S with R. When R is absent, every
    ''' occurrence of F is removed instead.
    ''' </summary>
    Public Class Component_ReplaceString
        Inherits GH_Component
        Public Sub New()
            MyBase.New("Replace String", "Rep", "Replace all occurences of a string with another", "Sets", "Strings")
        End Sub
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_StringReplace
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{4DF8DF00-3635-45bd-95E6-F9206296C110}")
            End Get
        End Property
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_StringParam("String", "S", "String to operate on.")
            pManager.Register_StringParam("Find", "F", "String to replace.")
            pManager.Register_StringParam("Replace", "R", "Optional String to replace with. If blank, all occurences of F will be removed.")
            ' Marking R optional lets the component solve while R has no data. GetData for R then
            ' fails and replace stays Nothing, which SolveInstance turns into an empty string.
            pManager.Param(2).Optional = True
        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.Register_StringParam("Result", "R", "Result of string replacement")
        End Sub
        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            Dim str As String = Nothing
            Dim find As String = Nothing
            Dim replace As String = Nothing

            If DA.GetData(0, str) = False Then Exit Sub
            If DA.GetData(1, find) = False Then Exit Sub
            ' The return value is ignored on purpose. A missing R is allowed, unlike a missing S
            ' or F, which end the method above.
            DA.GetData(2, replace)
            ' A null S or F produces no output.
            If str Is Nothing Then Exit Sub
            If find Is Nothing Then Exit Sub

            ' A missing R means every F is removed. For example, "banana" with F "an" gives "ba".
            If replace Is Nothing Then
                replace = String.Empty
            End If

            ' String.Replace matches case-sensitively and scans left to right without overlapping
            ' matches. For example, "aaa" with F "aa" and R "b" gives "ba", and "Banana" with F
            ' "b" is unchanged.
            DA.SetData(0, str.Replace(find, replace))
        End Sub
    End Class

    ''' <summary>
    ''' Component that copies part of S, starting at a zero-based index i. It copies either N
    ''' characters or, when N is absent, everything up to the end.
    ''' </summary>
    Public Class Component_SubString
        Inherits GH_Component
        Public Sub New()
            MyBase.New("SubString", "SubStr", "Extract a portion of a String", "Sets", "Strings")
        End Sub
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.primary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_SubString
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{07E0811F-034A-4504-BCA0-2D03B2C46217}")
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_StringParam("String", "S", "String to operate on.")
            pManager.Register_IntegerParam("Start", "i", "Zero based Index of first character to copy.")
            pManager.Register_IntegerParam("Count", "N", "Optional number of characters to copy. If blank, the entire remainder will be copied.")
            ' N is optional so the component still solves without it. SolveInstance relies on the
            ' -1 initial value of count to detect this case.
            pManager.Param(2).Optional = True
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.Register_StringParam("SubString", "S", "The resulting SubString")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            Dim str As String = Nothing
            ' count keeps its -1 when the optional N is not supplied, which selects the whole
            ' remainder.
            Dim start As Integer = -1
            Dim count As Integer = -1


            If DA.GetData(0, str) = False Then Exit Sub
            If DA.GetData(1, start) = False Then Exit Sub
            ' The return value is ignored because N may be missing. In that case GetData leaves
            ' count at -1.
            DA.GetData(2, count)

            If str Is Nothing Then Exit Sub
            ' A negative start would make Substring throw. The error message is shown on the
            ' component instead, and no output is set.
            If start < 0 Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Start index too low")
                Return
            End If
            ' An index equal to the length is rejected too, so an empty S always reports this
            ' error.
            If start >= str.Length() Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Start index too high")
                Return
            End If

            ' Any negative count takes this branch, not only a missing one, so an explicit N of -5
            ' also copies the remainder. For example, "Hello" with i 2 gives "llo".
            If count < 0 Then
                DA.SetData(0, str.Substring(start))
            Else
                ' For example, "Hello" with i 1 and N 3 gives "ell".
                count = System.Math.Min(count, str.Length - start)
                ' The Min clamp keeps start + count within the string, so an oversized N copies up
                ' to the end instead of throwing. For example, "Hello" with i 3 and N 10 gives
                ' Min(10, 2) = 2 and "lo".
                DA.SetData(0, str.Substring(start, count))
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Component that reports how many characters S has, as an integer output.
    ''' </summary>
    Public Class Component_StringLength
        Inherits GH_Component
        Public Sub New()
            MyBase.New("String Length", "Len", "Get the length (character count) of a String", "Sets", "Strings")
        End Sub
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.primary Or GH_Exposure.obscure
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_StringLength
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{DCA05F6F-E3D9-42e3-B3BB-EB20363FB335}")
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_StringParam("String", "S", "String to measure.")
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            ' The output is an integer parameter, so SolveInstance can pass the Length value or
            ' the literal 0 directly.
            pManager.Register_IntegerParam("Length", "L", "Number of characers in S")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            Dim str As String = Nothing
            If DA.GetData(0, str) = False Then Exit Sub
            ' A null string counts as length 0 rather than producing no output.
            If str Is Nothing Then
                DA.SetData(0, 0)
            Else
                ' Length counts UTF-16 code units, so a character outside the Basic Multilingual
                ' Plane, written as a surrogate pair, counts as 2.
                DA.SetData(0, str.Length())
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Component that splits S wherever any character of c occurs and outputs all fragments as a
    ''' list. It implements IGH_InitCodeAware so typed init code can fill in the separators.
    ''' </summary>
    Public Class Component_StringSplit
        Inherits GH_Component
        Implements IGH_InitCodeAware
        Public Sub New()
            MyBase.New("String Split", "Split", "Split the string into fragments using separators", "Sets", "Strings")
        End Sub
        ''' <summary>
        ''' Init code typed when placing the component is assigned to the Separators input, at index
        ''' 1.
        ''' </summary>
        Public Overloads Sub SetInitCode(ByVal code As String) Implements IGH_InitCodeAware.SetInitCode
            ' Parses a string to fill out default values.
            AssignInitCodeToInputParameter(1, code)
        End Sub

        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_StringSplit
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{04887D01-504C-480e-B2A2-01EA19CC5922}")
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_StringParam("String", "S", "String to split.")
            ' The input uses item access, so one whole string supplies the full set of separator
            ' characters. A c of ",;" splits on both commas and semicolons.
            pManager.Register_StringParam("Separators", "c", "Separator characters.")
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.Register_StringParam("Result", "R", "Resulting string fragments")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            Dim str As String = Nothing
            Dim seps As String = Nothing
            If DA.GetData(0, str) = False Then Exit Sub
            If DA.GetData(1, seps) = False Then Exit Sub
            ' A null S or c produces no output. If c arrives as an empty string, it passes this
            ' check, and String.Split then treats the empty separator array as whitespace. For
            ' example, "a b" with an empty c gives "a" and "b".
            If str Is Nothing OrElse seps Is Nothing Then Exit Sub
            ' Each character in the separator string acts as its own separator. None keeps empty
            ' fragments, so "a,,b" split on "," gives "a", "", "b".
            Dim result() As String = str.Split(seps.ToCharArray(), StringSplitOptions.None)
            If result Is Nothing Then Exit Sub
            ' SetDataList writes every fragment to R for this iteration. A string that contains
            ' none of the separators comes out as a single fragment equal to S.
            DA.SetDataList(0, result)
        End Sub
    End Class

    ''' <summary>
    ''' Component that concatenates a list of strings into one, placing the optional separator J
    ''' between neighbouring fragments. Typed init code seeds J.
    ''' </summary>
    Public Class Component_StringJoin
        Inherits GH_Component
        Implements IGH_InitCodeAware
        Public Sub New()
            MyBase.New("String Join", "Join", "Join a collection of loose strings into one", "Sets", "Strings")
        End Sub
        ''' <summary>
        ''' Init code typed when placing the component is assigned to the Join input, at index 1.
        ''' </summary>
        Public Overloads Sub SetInitCode(ByVal code As String) Implements IGH_InitCodeAware.SetInitCode
            ' Parses a string to fill out default values.
            AssignInitCodeToInputParameter(1, code)
        End Sub

        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_StringJoin
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{1274D51A-81E6-4ccf-AD1F-0EDF4C769CAC}")
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            ' List access delivers all strings of a branch in one call, so a single SolveInstance
            ' call joins them together. Item access would give one string per call instead.
            pManager.Register_StringParam("Strings", "S", "Strings to join.", GH_ParamAccess.list)
            pManager.Register_StringParam("Join", "J", "Fragment separator.")
            ' J is optional so the strings can be joined with nothing between them. The missing
            ' separator becomes an empty string in SolveInstance.
            pManager.Param(1).Optional = True
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.Register_StringParam("Result", "R", "Resulting string")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            Dim fragments As New List(Of String)()
            Dim join As String = Nothing
            ' GetDataList fails when S has no data, and then no Result is set.
            If DA.GetDataList(0, fragments) = False Then Exit Sub
            ' The return value is ignored because J may be missing. In that case join stays
            ' Nothing.
            DA.GetData(1, join)
            ' An empty list produces no output.
            If fragments.Count = 0 Then Exit Sub
            ' A missing separator joins the fragments directly. For example, ["a","b"] gives "ab".
            If join Is Nothing Then join = String.Empty

            ' For example, ["a","b","c"] with J "-" gives "a-b-c". String.Join inserts the
            ' separator only between elements, and it writes any null element as an empty string.
            DA.SetData(0, String.Join(join, fragments.ToArray()))
        End Sub
    End Class

    ''' <summary>
    ''' Component that strips whitespace from the start of S, the end of S, or both. Each side is
    ''' switched by its own Boolean input.
    ''' </summary>
    Public Class Component_StringTrim
        Inherits GH_Component
        Public Sub New()
            MyBase.New("String Trim", "Trim", "Remove whitespace characters from the start and end of a String.", "Sets", "Strings")
        End Sub
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_StringTrim
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{E4CB7168-5E32-4c54-B425-5A31C6FD685A}")
            End Get
        End Property
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_StringParam("String", "S", "String to split.")
            ' The True defaults apply while Start and End have nothing connected, so an unwired
            ' component trims both sides.
            pManager.Register_BooleanParam("Start", "S", "Trim whitespace at start.", True)
            pManager.Register_BooleanParam("End", "E", "Trim whitespace at end.", True)
        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.Register_StringParam("Result", "R", "Trimmed String.")
        End Sub
        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            Dim str As String = Nothing
            Dim trim_start As Boolean = False
            Dim trim_end As Boolean = False

            If DA.GetData(0, str) = False Then Exit Sub
            If DA.GetData(1, trim_start) = False Then Exit Sub
            ' All three inputs must yield data, or the method exits before setting Result.
            If DA.GetData(2, trim_end) = False Then Exit Sub

            ' TrimStart and TrimEnd with no arguments remove whitespace only. Each side is
            ' controlled on its own.
            If trim_start Then
                str = str.TrimStart()
            End If
            If trim_end Then
                str = str.TrimEnd()
            End If

            ' If both switches are False, S passes through unchanged. For example, "  ab  " with
            ' only Start set gives "ab  ".
            DA.SetData(0, str)
        End Sub
    End Class

    ''' <summary>
    ''' Component that sorts a list of string keys. When a value list of the same length is given,
    ''' the values are reordered so that each value stays paired with its key.
    ''' </summary>
    Public Class Component_SortString
        Inherits GH_Component
        Public Sub New()
            MyBase.New("Sort Strings", "SSort", "Sort a collection of Strings", "Sets", "Strings")
        End Sub
        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.secondary Or GH_Exposure.obscure
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{1FF80A00-1B1D-4fb3-926A-0C246261FC55}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_StringSort
            End Get
        End Property
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_StringParam("Keys", "K", "Strings to sort (sorting key)", GH_ParamAccess.list)
            ' A generic parameter accepts any data type. Its items are held as IGH_Goo, so the
            ' values pass through the sort unchanged.
            pManager.Register_GenericParam("Values", "V", "Optional values to sort synchronously", GH_ParamAccess.list)
            pManager.Param(1).Optional = True
        End Sub
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.Register_StringParam("Keys", "K", "Sorted strings")
            pManager.Register_GenericParam("Values", "V", "Sorted values")
        End Sub
        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            Dim keys As New List(Of String)()
            Dim values As New List(Of IGH_Goo)()

            If DA.GetDataList(0, keys) = False Then Exit Sub
            ' The return value is ignored because V is optional. When V is missing, values stays
            ' an empty list and the keys-only branch runs.
            DA.GetDataList(1, values)
            ' An empty key list produces no output on K or V.
            If keys.Count = 0 Then Exit Sub
            ' After a count mismatch the values are dropped, so the keys are still sorted on their
            ' own and V comes out empty.
            If values.Count > 0 AndAlso values.Count <> keys.Count Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "You must supply equal amounts of keys and values")
                values.Clear()
            End If

            If values.Count = 0 Then
                ' List.Sort uses the default string comparer, so the order follows the current
                ' culture's comparison rules rather than raw character codes.
                keys.Sort()
                DA.SetDataList(0, keys)
                ' V is set to an empty list so the output exists even when no values were given.
                DA.SetDataList(1, New List(Of IGH_Goo)())
            Else
                ' The keys are copied into arrays because the Array.Sort(keys, items) overload is
                ' needed. It applies the same reordering it makes to the first array to the second
                ' array.
                Dim keys_a() As String = keys.ToArray()
                Dim values_a() As IGH_Goo = values.ToArray()
                ' Each value moves with its key. For example, K [b,a] with V [1,2] gives [a,b] and
                ' [2,1]. Array.Sort is not stable, so values with equal keys may change order.
                System.Array.Sort(keys_a, values_a)
                DA.SetDataList(0, keys_a)
                ' The values array now follows the sorted key order, so the item at index n of V
                ' belongs to the key at index n of K.
                DA.SetDataList(1, values_a)
            End If
        End Sub
    End Class
End Namespace
