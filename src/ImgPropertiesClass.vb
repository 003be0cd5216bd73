' Exposes an image object's settings to a property grid and writes edits back to the kernel.
' ImgPropertyClass pairs a kernel object with its OBJImg and covers sizing mode, aspect-ratio
' locking, width, height and padding. Its setters push undo records to the kernel before changing
' anything, then call ReflectPropertyChange so the interface refreshes. While the keep-ratio flag
' equals 1, the width and height setters derive the other dimension from the bitmap's pixel
' proportions. ImageSizingChoice supplies the sizing labels as a closed list, and
' ObjectPropertyDescriptor makes AspectRatio read-only whenever the keep-ratio flag is nonzero.
Imports LMWebCreatorKernelRes11
Imports KernelManageObject
Imports LMWebCreatorCommon
Imports System.Drawing
Imports System.ComponentModel

Public Class ImgPropertyClass
    Inherits ClassBasePropertiesObject

#Region "private var"

    ''' <summary>
    ''' The same managed object as passed to the constructor, cast to OBJImg; CType raises
    ''' InvalidCastException if it is another type.
    ''' </summary>
    Protected m_img As OBJImg = Nothing
#End Region

#Region "public var"
#End Region


#Region "init/terminate"
    Public Sub New(ByVal objet As LMHypKernelWrp11.CLMObject, ByVal manobjet As CLMManageObject)
        MyBase.New()
        SetObjectBase(objet)
        m_img = CType(manobjet, OBJImg)

    End Sub
#End Region

#Region "Properties"
    '----- proprietes de l'object -----
#Region "Dimensions"
    <Browsable(False), GlobalizedCategoryAttribute("CAT_DIMENSIONS")> _
        Public Property ImageSizing() As String
        Get
            ' The enum's integer value is used as an index into m_ResImageSizing, so each
            ' IMAGE_SIZING value must equal the index of its label for the getter and the Select
            ' below to round-trip.
            Return m_ResImageSizing(CType(m_img.m_imageSizing, Integer))

        End Get
        Set(ByVal Value As String)
            'push modif obj to kernel
            m_kernel.PushUndoModifyObject(m_object, True)
            'push value in LMObjects
            Select Case Value
                ' Matching is by label string; a value matching no label leaves the mode
                ' unchanged, but the undo record is already pushed and the refresh still runs.
                Case m_ResImageSizing(0)
                    'none
                    m_img.m_imageSizing = OBJImg.IMAGE_SIZING.NONE
                Case m_ResImageSizing(1)
                    m_img.m_imageSizing = OBJImg.IMAGE_SIZING.BESTFIT
                Case m_ResImageSizing(2)
                    m_img.m_imageSizing = OBJImg.IMAGE_SIZING.STRETCH
                Case m_ResImageSizing(3)
                    m_img.m_imageSizing = OBJImg.IMAGE_SIZING.ZOOM

            End Select

            'refresh interface
            m_kernel.ReflectPropertyChange(m_object.objectname)
        End Set

    End Property
    <TypeConverter(GetType(TrueFalseConverter))> _
        Public Property AspectRatio() As Boolean
        Get
            ' Any nonzero keep-ratio value reads as True.
            Return m_img.m_keepratio <> 0
        End Get
        Set(ByVal value_keepRatio As Boolean)
            'push modif obj to kernel
            m_kernel.PushUndoModifyObject(m_object, True)

            'push value in LMObjects
            m_img.m_keepratio = -(Not value_keepRatio = 0)

            ' Not binds looser than =, so the assignment above yields Not (value = 0), negated:
            ' True stores 1 and False stores 0, and this branch runs when the lock is switched on.
            If (m_img.m_keepratio = 1) Then
                Dim oldW As Integer = m_object.w
                Dim oldH As Integer = m_object.h
                Dim rc As New Rectangle

                ' The current size is passed to GetBmpBestFitRect, and the object is resized only
                ' when the fitted rectangle differs, so re-enabling on an already fitted frame
                ' changes nothing.
                m_img.GetBmpBestFitRect(oldW, oldH, rc)
                If ((oldW <> rc.Width) Or (oldH <> rc.Height)) Then
                    m_object.w = rc.Width
                    m_object.h = rc.Height
                End If

            End If

            'reflect modifications
            m_kernel.ReflectPropertyChange(m_img.ObjectName)
        End Set

    End Property
    '##########################################################################################
    <GlobalizedCategoryAttribute("CAT_DIMENSIONS")> _
        Public Shadows Property Width() As String
        Get
            Return MyBase.Width
        End Get
        Set(ByVal value_w As String)
            ' cas of fullsize body
            If m_object.IsMaximize() Then
                ' Maximized objects silently ignore width edits.
                Return
            End If

            ' On mobile, or with the ratio unlocked, the edit goes straight to the base Width
            ' setter.
            If (Not CoreCtx.IsMobile) AndAlso (m_img.m_keepratio = 1) Then
                Dim w As Integer
                Dim h As Integer
                Dim objectname As String
                Dim factor As Double
                ' CInt runs before the Try, so a non-numeric entry raises out of the setter rather
                ' than being swallowed.
                w = CInt(value_w)
                ' Example: a 400x300 bitmap gives factor 0.75; width 200 gives height 150, and
                ' width 201 gives 150.75, which Int truncates to 150.
                factor = m_img.m_bmp.Height / m_img.m_bmp.Width
                h = CInt(Int(w * factor))
                objectname = m_object.objectname
                ' The begin and end marks group the optional page change and the object
                ' modification into one undo step, recorded before the size changes so undo
                ' restores the old size.
                m_kernel.UndoPropertyMarkBegin(True)
                If Name = m_kernel.GetPageObjectName() Then
                    m_kernel.PushUndoPageChange()
                End If
                m_kernel.PushUndoModifyObject(m_object, True)
                m_kernel.UndoPropertyMarkEnd(True)
                ' Any failure while converting or assigning the size is swallowed; the undo step
                ' recorded above remains.
                Try
                    Dim elemX As Integer
                    Dim elemY As Integer
                    Dim elemW As Integer
                    Dim elemH As Integer
                    ' w and h are treated as full-size values. The zero rectangle is first mapped
                    ' to full size to obtain an origin, then that origin with w and h is mapped
                    ' back to element units, and only the resulting width and height are stored.
                    m_object.CalculElementToFullSize(0, 0, 0, 0, elemX, elemY, elemW, elemH)
                    m_object.CalculFullSizeToElement(elemX, elemY, w, h, elemX, elemY, elemW, elemH)
                    m_object.w = elemW
                    m_object.h = elemH
                    m_kernel.ReflectPropertyChange(objectname)
                    ' The size notification follows the property notification so listeners see the
                    ' new w and h.
                    m_kernel.ReflectSizeChange(objectname)
                Catch ex As Exception
                    'changement de taille impossible
                End Try
            Else
                MyBase.Width = value_w
            End If
        End Set
    End Property
    '#####################################################################

    <GlobalizedCategoryAttribute("CAT_DIMENSIONS")> _
    Public Shadows Property Height() As String
        Get
            Return MyBase.Height
        End Get

        Set(ByVal value_h As String)
            ' cas of fullsize body
            If m_object.IsMaximize() Then
                ' Same maximized guard as Width.
                Return
            End If

            If (Not CoreCtx.IsMobile) AndAlso (m_img.m_keepratio = 1) Then
                Dim w As Integer
                Dim h As Integer
                Dim objectname As String
                Dim factor As Double
                ' keep ratio active
                h = CInt(value_h)
                ' Inverse of the Width factor. Example: a 400x300 bitmap gives about 1.333; height
                ' 150 gives width 200, and height 100 gives 133.33, truncated to 133.
                factor = m_img.m_bmp.Width / m_img.m_bmp.Height
                w = CInt(Int(h * factor))
                objectname = m_object.objectname
                m_kernel.UndoPropertyMarkBegin(True)
                If Name = m_kernel.GetPageObjectName() Then
                    m_kernel.PushUndoPageChange()
                End If
                m_kernel.PushUndoModifyObject(m_object, True)
                m_kernel.UndoPropertyMarkEnd(True)
                Try
                    Dim elemX As Integer
                    Dim elemY As Integer
                    Dim elemW As Integer
                    Dim elemH As Integer
                    m_object.CalculElementToFullSize(0, 0, 0, 0, elemX, elemY, elemW, elemH)
                    m_object.CalculFullSizeToElement(elemX, elemY, w, h, elemX, elemY, elemW, elemH)
                    m_object.w = elemW
                    m_object.h = elemH
                    m_kernel.ReflectPropertyChange(objectname)
                    m_kernel.ReflectSizeChange(objectname)
                Catch ex As Exception
                    'changement de taille impossible
                End Try
            Else
                MyBase.Height = value_h
            End If
        End Set
    End Property

    ''' <summary>
    ''' These padding and alignment overrides only add Browsable(True) and the alignment category;
    ''' getting and setting are delegated unchanged to the base class.
    ''' </summary>
    <Browsable(True), GlobalizedCategoryAttribute("CAT_CHILDREN_ALIGNMENT")> _
    Public Overrides Property Padding() As Integer
        Get
            Return MyBase.Padding()
        End Get
        Set(ByVal Value As Integer)
            MyBase.Padding = Value
        End Set
    End Property

    <Browsable(True), GlobalizedCategoryAttribute("CAT_CHILDREN_ALIGNMENT")> _
    Public Overrides Property Padding_Left() As Integer
        Get
            Return MyBase.Padding_Left()
        End Get
        Set(ByVal Value As Integer)
            MyBase.Padding_Left = Value
        End Set
    End Property

    <Browsable(True), GlobalizedCategoryAttribute("CAT_CHILDREN_ALIGNMENT")> _
     Public Overrides Property Padding_Top() As Integer
        Get
            Return MyBase.Padding_Top()
        End Get
        Set(ByVal Value As Integer)
            MyBase.Padding_Top = Value
        End Set
    End Property

    <Browsable(True), GlobalizedCategoryAttribute("CAT_CHILDREN_ALIGNMENT")> _
     Public Overrides Property Padding_Right() As Integer
        Get
            Return MyBase.Padding_Right()
        End Get
        Set(ByVal Value As Integer)
            MyBase.Padding_Right = Value
        End Set
    End Property

    <Browsable(True), GlobalizedCategoryAttribute("CAT_CHILDREN_ALIGNMENT")> _
     Public Overrides Property Padding_Bottom() As Integer
        Get
            Return MyBase.Padding_Bottom()
        End Get
        Set(ByVal Value As Integer)
            MyBase.Padding_Bottom = Value
        End Set
    End Property

    <Browsable(True), GlobalizedCategoryAttribute("CAT_CHILDREN_ALIGNMENT")> _
     Public Overrides Property IsChildsAlign() As String
        Get
            Return MyBase.IsChildsAlign()
        End Get
        Set(ByVal Value As String)
            MyBase.IsChildsAlign = Value
        End Set
    End Property

#End Region

#End Region

#Region "Converters"
    ''' <summary>
    ''' Type converter that offers the localized sizing labels held by the edited object.
    ''' </summary>
    Public Class ImageSizingChoice
        Inherits StringConverter

        Public Overrides Function GetStandardValuesSupported(ByVal context As _
        ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' An exclusive list forces a drop-down, so only strings matching the ImageSizing setter's
        ''' Select cases can be entered.
        ''' </summary>
        Public Overrides Function GetStandardValuesExclusive(ByVal context As _
        ITypeDescriptorContext) As Boolean
            ' Display a combo otherwise textbox could create crash
            Return True ' kernel combo control not up to date (ancestors)
        End Function

        Public Overrides Function GetStandardValues(ByVal context As _
        ITypeDescriptorContext) As StandardValuesCollection
            Dim p As ClassBasePropertiesObject

            ' With several objects selected, the grid passes an array, and the first object's
            ' labels are used.
            If TypeOf context.Instance Is Array Then
                Dim instances As Array = CType(context.Instance, Array)
                p = CType(instances(0), ClassBasePropertiesObject)
            Else
                p = CType(context.Instance, ClassBasePropertiesObject)
            End If
            Return (New StandardValuesCollection(CType(p.m_ResImageSizing, ICollection)))
        End Function
    End Class

#End Region
End Class

''' <summary>
''' Wraps a base property descriptor so read-only state can depend on the image's current keep-ratio
''' flag.
''' </summary>
Public Class ObjectPropertyDescriptor
    Inherits GlobalizedBaseObjectPropertyDescriptor

#Region "private var"

    Protected m_object As LMHypKernelWrp11.CLMObject
    Protected m_img As OBJImg
    Protected m_Kernel As LMHypKernelWrp11.CLMKernel

#End Region

#Region "init/terminate"

    Public Sub New(ByRef basePropertyDescriptor As PropertyDescriptor, ByVal _object As LMHypKernelWrp11.CLMObject, ByVal _img As OBJImg)
        MyBase.New(basePropertyDescriptor, _object)
        Me.m_object = _object
        Me.m_img = _img
        ' GetKernel fills m_Kernel through its argument.
        Me.m_object.GetKernel(m_Kernel)
    End Sub

#End Region

#Region "others"
    ' override if property is read only
    Public Overrides ReadOnly Property IsReadOnly() As Boolean
        Get
            ' Once the keep-ratio flag is nonzero, AspectRatio becomes read-only, so this
            ' descriptor lets the lock be set but not cleared from the grid; every other property
            ' keeps the base behaviour.
            If Me.basePropertyDescriptor.Name = "AspectRatio" Then
                Return m_img.m_keepratio <> 0
            End If
            Return MyBase.IsReadOnly()
        End Get
    End Property

#End Region

End Class
