' Stand-in for the editor's resource library (LMWebCreatorKernelRes11): helpers and the property
' grid's base classes. The editor is not to be had; these small versions do the same work.
Imports LMHypKernelWrp11

Namespace LMWebCreatorKernelRes11

    Public Class VBHelpers
        ''' <summary>Keeps the old file when tmp has the same bytes, else replaces it; returns its web path.</summary>
        Public Function OptimiseFileCompare(ByVal kernel As CLMKernel, ByVal file As String, ByVal tmp As String) As String
            If Not (IO.File.Exists(file) AndAlso LMWebCreatorCommon.CompareBinary(file, tmp)) Then IO.File.Copy(tmp, file, True)
            IO.File.Delete(tmp)
            Return kernel.FileToRelatifPathWeb(file)
        End Function

        ''' <summary>The editor translates the controls' captions here; the stand-in's are English already.</summary>
        Public Shared Sub LMInitControls(ByVal controls As Control.ControlCollection, ByVal kernel As CLMKernel)
        End Sub
    End Class

    ''' <summary>Property-grid base of an element: its rows go through the plug-in's ObjectPropertyDescriptor.</summary>
    Public Class ClassBasePropertiesObject
        Implements ICustomTypeDescriptor

        Public m_kernel As CLMKernel
        Public m_object As CLMObject
        ''' <summary>The sizing names in enum order.</summary>
        Public m_ResImageSizing As String() = {"None", "Best fit", "Stretch", "Zoom", "Max width"}

        Public Sub SetObjectBase(ByVal obj As CLMObject)
            m_object = obj
            obj.GetKernel(m_kernel)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_object.objectname
            End Get
        End Property

        Private Sub SetSize(ByVal w As Integer, ByVal h As Integer)
            m_kernel.PushUndoModifyObject(m_object, True)
            Dim ex, ey, ew, eh As Integer
            m_object.CalculElementToFullSize(0, 0, 0, 0, ex, ey, ew, eh)
            m_object.CalculFullSizeToElement(ex, ey, If(w < 0, ew, w), If(h < 0, eh, h), ex, ey, ew, eh)
            m_object.w = ew : m_object.h = eh
            m_kernel.ReflectPropertyChange(m_object.objectname)
            m_kernel.ReflectSizeChange(m_object.objectname)
        End Sub

        ''' <summary>The width with the paddings, as text.</summary>
        <GlobalizedCategory("CAT_DIMENSIONS")> Public Property Width As String
            Get
                Return (m_object.w + m_object.padding_left + m_object.padding_right).ToString()
            End Get
            Set(ByVal value As String)
                SetSize(CInt(value), -1)
            End Set
        End Property

        <GlobalizedCategory("CAT_DIMENSIONS")> Public Property Height As String
            Get
                Return (m_object.h + m_object.padding_top + m_object.padding_bottom).ToString()
            End Get
            Set(ByVal value As String)
                SetSize(-1, CInt(value))
            End Set
        End Property

        Private Sub SetPadding(ByVal t As Integer, ByVal r As Integer, ByVal b As Integer, ByVal l As Integer)
            m_kernel.PushUndoModifyObject(m_object, True)
            m_object.padding_top = t : m_object.padding_right = r : m_object.padding_bottom = b : m_object.padding_left = l
            m_kernel.ReflectPropertyChange(m_object.objectname)
        End Sub

        ''' <summary>All four paddings at once; reads the left one.</summary>
        Public Overridable Property Padding As Integer
            Get
                Return m_object.padding_left
            End Get
            Set(ByVal value As Integer)
                SetPadding(value, value, value, value)
            End Set
        End Property

        Public Overridable Property Padding_Left As Integer
            Get
                Return m_object.padding_left
            End Get
            Set(ByVal value As Integer)
                SetPadding(m_object.padding_top, m_object.padding_right, m_object.padding_bottom, value)
            End Set
        End Property

        Public Overridable Property Padding_Top As Integer
            Get
                Return m_object.padding_top
            End Get
            Set(ByVal value As Integer)
                SetPadding(value, m_object.padding_right, m_object.padding_bottom, m_object.padding_left)
            End Set
        End Property

        Public Overridable Property Padding_Right As Integer
            Get
                Return m_object.padding_right
            End Get
            Set(ByVal value As Integer)
                SetPadding(m_object.padding_top, value, m_object.padding_bottom, m_object.padding_left)
            End Set
        End Property

        Public Overridable Property Padding_Bottom As Integer
            Get
                Return m_object.padding_bottom
            End Get
            Set(ByVal value As Integer)
                SetPadding(m_object.padding_top, m_object.padding_right, value, m_object.padding_left)
            End Set
        End Property

        ''' <summary>How the children are aligned, as its number.</summary>
        Public Overridable Property IsChildsAlign As String
            Get
                Return m_object.IsChildsAlign.ToString()
            End Get
            Set(ByVal value As String)
                m_kernel.PushUndoModifyObject(m_object, True)
                m_object.IsChildsAlign = CInt(value)
                m_kernel.ReflectPropertyChange(m_object.objectname)
            End Set
        End Property

        Public Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Dim rows As PropertyDescriptorCollection = TypeDescriptor.GetProperties(Me, attributes, True)
            Dim descType As Type = Me.GetType().Assembly.GetTypes().FirstOrDefault(Function(t) t.Name = "ObjectPropertyDescriptor")
            If descType Is Nothing Then Return rows
            Dim wrapped As New PropertyDescriptorCollection(Nothing)
            For Each pd As PropertyDescriptor In rows
                wrapped.Add(DirectCast(Activator.CreateInstance(descType, pd, m_object, m_object.Manage), PropertyDescriptor))
            Next
            Return wrapped
        End Function

        Public Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Return GetProperties(Nothing)
        End Function

        Public Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
            Return TypeDescriptor.GetAttributes(Me, True)
        End Function

        Public Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
            Return TypeDescriptor.GetClassName(Me, True)
        End Function

        Public Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
            Return TypeDescriptor.GetComponentName(Me, True)
        End Function

        Public Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
            Return TypeDescriptor.GetConverter(Me, True)
        End Function

        Public Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
            Return TypeDescriptor.GetDefaultEvent(Me, True)
        End Function

        Public Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
            Return TypeDescriptor.GetDefaultProperty(Me, True)
        End Function

        Public Function GetEditor(ByVal editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
            Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
        End Function

        Public Function GetEvents(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return TypeDescriptor.GetEvents(Me, attributes, True)
        End Function

        Public Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return TypeDescriptor.GetEvents(Me, True)
        End Function

        Public Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
            Return Me
        End Function
    End Class

    ''' <summary>A category named by a key such as CAT_DIMENSIONS, shown as "Dimensions".</summary>
    Public Class GlobalizedCategoryAttribute
        Inherits CategoryAttribute

        Public Sub New(ByVal key As String)
            MyBase.New(key)
        End Sub

        Protected Overrides Function GetLocalizedString(ByVal value As String) As String
            Dim text As String = value.Replace("CAT_", "").Replace("_", " ").ToLower()
            Return Char.ToUpper(text(0)) & text.Substring(1)
        End Function
    End Class

    ''' <summary>Shows a Boolean row as True / False (plain).</summary>
    Public Class TrueFalseConverter
        Inherits BooleanConverter
    End Class

    ''' <summary>A grid row that hands every call on to the row it wraps.</summary>
    Public Class GlobalizedBaseObjectPropertyDescriptor
        Inherits PropertyDescriptor

        Protected basePropertyDescriptor As PropertyDescriptor

        Public Sub New(ByRef basePropertyDescriptor As PropertyDescriptor, ByVal obj As CLMObject)
            MyBase.New(basePropertyDescriptor)
            Me.basePropertyDescriptor = basePropertyDescriptor
        End Sub

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return basePropertyDescriptor.ComponentType
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return basePropertyDescriptor.IsReadOnly
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Return basePropertyDescriptor.PropertyType
            End Get
        End Property

        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return basePropertyDescriptor.CanResetValue(component)
        End Function

        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return basePropertyDescriptor.GetValue(component)
        End Function

        Public Overrides Sub ResetValue(ByVal component As Object)
            basePropertyDescriptor.ResetValue(component)
        End Sub

        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            basePropertyDescriptor.SetValue(component, value)
        End Sub

        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            Return basePropertyDescriptor.ShouldSerializeValue(component)
        End Function
    End Class

End Namespace
