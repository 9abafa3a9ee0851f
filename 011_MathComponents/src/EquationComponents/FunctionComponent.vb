' Declares seven concrete variants of Component_AbstractFunction that differ only in arity, from
' two to eight variables. Each class passes a name, nickname and description to the base
' constructor, supplies its variable names through InputVariableNames, and returns its own icon
' and fixed GUID; all other behaviour comes from the base class. The two- and three-variable forms
' keep the base exposure. The forms with four or more variables report hidden exposure, so
' Grasshopper leaves them off the toolbar but still opens definitions that already use them.
Imports Grasshopper.Kernel

Namespace EquationComponents

    ''' <summary>
    ''' Two-variable form; it does not override Exposure, so it keeps whatever exposure the base
    ''' class reports.
    ''' </summary>
    Public Class Component_Function_XY : Inherits Component_AbstractFunction

        Public Sub New()
            ' The braces in the description list the same names that InputVariableNames returns,
            ' so a change to one must be matched in the other.
            MyBase.New("F2", "F(x,y)", "A function of two variables; {x,y}")
        End Sub

        Protected Overrides ReadOnly Property InputVariableNames() As String()
            Get
                ' A fresh array is built on every read, so a caller that modifies the returned
                ' array cannot affect a later read; its length is this class's arity, here 2.
                Return New String() {"x", "y"}
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_F2
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' Grasshopper identifies the component type by this GUID when it saves and reopens
                ' definitions, so it must stay unchanged and distinct from the GUIDs of the
                ' sibling classes.
                Return New System.Guid("{00EC9ECD-4E1D-45ba-A8FC-DFF716DBD9E4}")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Adds z as a third variable after x and y; like the two-variable form it keeps the base
    ''' exposure.
    ''' </summary>
    Public Class Component_Function_XYZ : Inherits Component_AbstractFunction

        Public Sub New()
            MyBase.New("F3", "F(x,y,z)", "A function of three variables; {x,y,z}.")
        End Sub

        Protected Overrides ReadOnly Property InputVariableNames() As String()
            Get
                Return New String() {"x", "y", "z"}
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_F3
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{2F77B45B-034D-4053-8872-F38D87CBC676}")
            End Get
        End Property
    End Class

    Public Class Component_Function_ABCD : Inherits Component_AbstractFunction

        Public Sub New()
            MyBase.New("F4", "F(a,b,c,d)", "A function of four variables; {a,b,c,d}.")
        End Sub

        ''' <summary>
        ''' Hidden exposure keeps this form and every larger one off the toolbar, while files that
        ''' already contain them still load.
        ''' </summary>
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property InputVariableNames() As String()
            Get
                Return New String() {"a", "b", "c", "d"}
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_F4
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{07EFD5E1-D7F4-4205-AB99-83E68175564E}")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Extends the four-letter set with x; the remaining classes keep a, b, c, d first and append
    ''' letters taken from the end of the alphabet.
    ''' </summary>
    Public Class Component_Function_ABCD_X : Inherits Component_AbstractFunction

        Public Sub New()
            MyBase.New("F5", "F(a,b,c,d,x)", "A function of five variables; {a,b,c,d,x}.")
        End Sub

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property InputVariableNames() As String()
            Get
                Return New String() {"a", "b", "c", "d", "x"}
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_F5
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{322F0E6E-D434-4d07-9F8D-F214BB248CB1}")
            End Get
        End Property
    End Class

    Public Class Component_Function_ABCD_XY : Inherits Component_AbstractFunction

        Public Sub New()
            MyBase.New("F6", "F(a,b,c,d,x,y)", "A function of six variables; {a,b,c,d,x,y}.")
        End Sub

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property InputVariableNames() As String()
            Get
                ' Six names: the a to d block followed by x and y, matching the description string
                ' passed to the base constructor.
                Return New String() {"a", "b", "c", "d", "x", "y"}
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_F6
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{4783B96F-6197-4058-A688-B4BA04C00962}")
            End Get
        End Property
    End Class

    Public Class Component_Function_ABCD_XYZ : Inherits Component_AbstractFunction

        Public Sub New()
            MyBase.New("F7", "F(a,b,c,d,x,y,z)", "A function of seven variables; {a,b,c,d,x,y,z}.")
        End Sub

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property InputVariableNames() As String()
            Get
                Return New String() {"a", "b", "c", "d", "x", "y", "z"}
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_F7
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{E9628B21-49D6-4e56-900E-49F4BD4ADC85}")
            End Get
        End Property
    End Class

    Public Class Component_Function_ABCD_WXYZ : Inherits Component_AbstractFunction

        Public Sub New()
            MyBase.New("F8", "F(a,b,c,d,w,x,y,z)", "A function of eight variables; {a,b,c,d,w,x,y,z}.")
        End Sub

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property InputVariableNames() As String()
            Get
                ' Eight names, the largest set here; w comes before x so the trailing letters stay
                ' in alphabetical order, as the description lists them.
                Return New String() {"a", "b", "c", "d", "w", "x", "y", "z"}
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_F8
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{F2A97AC6-4F11-4c81-834D-50ECD782675C}")
            End Get
        End Property
    End Class

End Namespace
