' Publishes a parameter's collected value as a named constant on its owning document, so the
' expression language can refer to it by the parameter's nickname. After data is collected,
' OnVolatileDataCollected checks that the nickname is a valid variable name and finds the
' document. It then converts the first item to a variant and passes it to DefineConstant. The
' attributes class hides the output grip, so the constant has no outgoing wires.
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Special
    Public Class GH_ConstantObjectAttributes
        Inherits GH_FloatingParamAttributes

        Public Sub New(owner As GH_ConstantObject)
            MyBase.New(owner)
        End Sub

        ''' <summary>
        ''' No output grip is drawn, so wires cannot be dragged out of a constant; its value is
        ''' shared with the document through DefineConstant instead.
        ''' </summary>
        Public Overrides ReadOnly Property HasOutputGrip As Boolean
            Get
                Return False
            End Get
        End Property
    End Class
    Public Class GH_ConstantObject
        Inherits GH_Param(Of IGH_Goo)
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Constant", "constant", "Define a document-wide constant for use in Expressions", "Params", "Primitive"))
        End Sub

        Public Overrides Sub CreateAttributes()
            m_attributes = New GH_ConstantObjectAttributes(Me)
        End Sub

        Protected Overrides Function InstantiateT() As IGH_Goo
            Return New GH_ObjectWrapper
        End Function

        Protected Overrides Sub OnVolatileDataCollected()
            ' An invalid nickname stops processing here, so no constant is defined under a name
            ' the expression parser could not reference.
            If GH_ExpressionParser.IsValidVariableName(NickName) = False Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("{0} is not a valid variable name", NickName))
                Return
            End If

            If VolatileData.IsEmpty = False Then
                ' Extra values only raise an error message; processing goes on and only the first
                ' item is used.
                If VolatileDataCount > 1 Then AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Constants can only be supplied with a single value. Only the first value will be handled")

                Dim doc As GH_Document = OnPingDocument()
                If doc Is Nothing Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Owner document could not be found")
                    Return
                End If

                ' A null first item still defines the constant, with a default variant, so the
                ' name stays defined.
                Dim item = m_data.FirstItem(False)
                If item Is Nothing Then
                    doc.DefineConstant(NickName, New GH_Variant)
                Else
                    Dim var = GH_Convert.ToVariant(item)
                    ' The message marks a type of 0 from the conversion as a value the expression
                    ' language cannot represent; the constant is still defined, with only a
                    ' warning.
                    If var.Type = 0 Then AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Value of constant cannot be represented by the Expression language")
                    doc.DefineConstant(NickName, var)
                End If
            End If
        End Sub

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Public Overrides ReadOnly Property Kind As GH_ParamKind
            Get
                Return GH_ParamKind.floating
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Constant_24x24
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{4AD6703B-84CD-4957-A1B3-F1C6EC270D9C}")
            End Get
        End Property
    End Class
End Namespace
