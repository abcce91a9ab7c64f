' Stand-in for the maker's helper library TORTERIO.TORTERIOTools: run-time property bag for the PropertyGrid (TORTERIOTypeDescriptor). Not the real product.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Globalization

Namespace TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor

    ''' <summary>
    ''' A property bag: properties are added at run time (AddProperty), read and written by name
    ''' through the default property Item, and shown/edited in a PropertyGrid (ICustomTypeDescriptor).
    ''' Names are compared without case.
    ''' </summary>
    Public Class TORTERIOTypeDesc
        Implements ICustomTypeDescriptor, IDisposable

        Private ReadOnly pProps As New List(Of TORTERIOTypeDescProperty)
        Private ReadOnly pValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Adds (or replaces) a property. PropertyType Nothing takes the type of Value (String if
        ''' that is Nothing too). ItemList gives a fixed choice list, Editor a UITypeEditor.
        ''' </summary>
        Public Sub AddProperty(ByVal Name As String, Optional ByVal DisplayName As String = Nothing, Optional ByVal PropertyType As Type = Nothing,
                               Optional ByVal Description As String = "", Optional ByVal Value As Object = Nothing, Optional ByVal Category As String = "",
                               Optional ByVal ItemList As IEnumerable = Nothing, Optional ByVal Editor As UITypeEditor = Nothing)
            If String.IsNullOrEmpty(Name) Then Throw New ArgumentException("Name")
            If PropertyType Is Nothing Then PropertyType = If(Value Is Nothing, GetType(String), Value.GetType)
            Dim items As List(Of String) = Nothing
            If ItemList IsNot Nothing Then
                items = New List(Of String)
                For Each it As Object In ItemList
                    items.Add(If(it, "").ToString)
                Next
            End If
            Dim prop As New TORTERIOTypeDescProperty(Name, If(String.IsNullOrEmpty(DisplayName), Name, DisplayName), PropertyType,
                                                     If(Description, ""), If(Category, ""), items, Editor)
            pProps.RemoveAll(Function(p) String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase))
            pProps.Add(prop)
            pValues(Name) = ConvertValue(Value, PropertyType)
        End Sub

        ''' <summary>
        ''' Value of the property Name; Nothing if there is no such property. Setting a name that
        ''' is not there adds it (type taken from the value).
        ''' </summary>
        Default Public Property Item(ByVal Name As String) As Object
            Get
                Dim v As Object = Nothing
                If Name IsNot Nothing AndAlso pValues.TryGetValue(Name, v) Then Return v
                Return Nothing
            End Get
            Set(ByVal value As Object)
                Dim prop As TORTERIOTypeDescProperty = pProps.Find(Function(p) String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase))
                If prop Is Nothing Then
                    AddProperty(Name:=Name, Value:=value)
                Else
                    pValues(prop.Name) = ConvertValue(value, prop.PropertyType)
                End If
            End Set
        End Property

        ' Converts a value to the property's type where that works (e.g. "12,5" to Double), else keeps it.
        Private Shared Function ConvertValue(ByVal Value As Object, ByVal TargetType As Type) As Object
            If Value Is Nothing OrElse TargetType Is Nothing OrElse TargetType.IsInstanceOfType(Value) Then Return Value
            Try
                If TypeOf Value Is String Then
                    Dim conv As TypeConverter = TypeDescriptor.GetConverter(TargetType)
                    If conv IsNot Nothing AndAlso conv.CanConvertFrom(GetType(String)) Then
                        If CStr(Value).Length = 0 AndAlso TargetType.IsValueType Then Return Activator.CreateInstance(TargetType)
                        Return conv.ConvertFromString(Nothing, CultureInfo.CurrentCulture, CStr(Value))
                    End If
                End If
                If TypeOf Value Is IConvertible AndAlso GetType(IConvertible).IsAssignableFrom(TargetType) Then
                    Return Convert.ChangeType(Value, TargetType, CultureInfo.CurrentCulture)
                End If
            Catch
            End Try
            Return Value
        End Function

        ''' <summary>The properties, each a TORTERIOTypeDescProperty.</summary>
        Public Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Return New PropertyDescriptorCollection(pProps.ToArray())
        End Function

        Public Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            ' The attributes argument is ignored in this stub, so every added property comes back
            ' whatever filter the caller passes, whereas ICustomTypeDescriptor expects this
            ' overload to return only properties matching the given attributes.
            Return GetProperties()
        End Function

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            pProps.Clear()
            pValues.Clear()
        End Sub

        Private Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
            Return TypeDescriptor.GetAttributes(Me, True)
        End Function
        Private Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
            Return TypeDescriptor.GetClassName(Me, True)
        End Function
        Private Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
            Return TypeDescriptor.GetComponentName(Me, True)
        End Function
        Private Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
            Return TypeDescriptor.GetConverter(Me, True)
        End Function
        Private Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
            Return TypeDescriptor.GetDefaultEvent(Me, True)
        End Function
        Private Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
            Return If(pProps.Count > 0, pProps(0), Nothing)
        End Function
        Private Function GetEditor(ByVal editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
            Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
        End Function
        Private Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return TypeDescriptor.GetEvents(Me, True)
        End Function
        Private Function GetEvents(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return TypeDescriptor.GetEvents(Me, attributes, True)
        End Function
        Private Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
            Return Me
        End Function

        ''' <summary>One run-time property; GetValue/SetValue go to the bag passed as component.</summary>
        Public Class TORTERIOTypeDescProperty
            Inherits PropertyDescriptor

            Private ReadOnly pType As Type
            Private ReadOnly pItems As List(Of String)
            Private ReadOnly pEditor As UITypeEditor

            Friend Sub New(Name As String, DisplayName As String, PropertyType As Type, Description As String, Category As String,
                           Items As List(Of String), Editor As UITypeEditor)
                MyBase.New(Name, If(String.IsNullOrEmpty(Category),
                                    New Attribute() {New DisplayNameAttribute(DisplayName), New DescriptionAttribute(Description)},
                                    New Attribute() {New DisplayNameAttribute(DisplayName), New DescriptionAttribute(Description), New CategoryAttribute(Category)}))
                pType = PropertyType
                pItems = Items
                pEditor = Editor
            End Sub

            Public Overrides ReadOnly Property ComponentType As Type
                Get
                    Return GetType(TORTERIOTypeDesc)
                End Get
            End Property
            Public Overrides ReadOnly Property IsReadOnly As Boolean
                Get
                    Return False
                End Get
            End Property
            Public Overrides ReadOnly Property PropertyType As Type
                Get
                    Return pType
                End Get
            End Property

            Public Overrides Function GetValue(component As Object) As Object
                Dim bag As TORTERIOTypeDesc = TryCast(component, TORTERIOTypeDesc)
                If bag Is Nothing Then Return Nothing
                Return bag(Name)
            End Function

            Public Overrides Sub SetValue(component As Object, value As Object)
                Dim bag As TORTERIOTypeDesc = TryCast(component, TORTERIOTypeDesc)
                If bag Is Nothing Then Return
                bag(Name) = value
                OnValueChanged(component, EventArgs.Empty)
            End Sub

            Public Overrides Function CanResetValue(component As Object) As Boolean
                Return False
            End Function
            Public Overrides Sub ResetValue(component As Object)
                SetValue(component, Nothing)
            End Sub
            Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
                Return False
            End Function

            ''' <summary>With an item list: a converter offering exactly those items.</summary>
            Public Overrides ReadOnly Property Converter As TypeConverter
                Get
                    If pItems IsNot Nothing Then Return New ItemListConverter(pItems, pType)
                    Return MyBase.Converter
                End Get
            End Property

            Public Overrides Function GetEditor(editorBaseType As Type) As Object
                If pEditor IsNot Nothing AndAlso editorBaseType IsNot Nothing AndAlso editorBaseType.IsInstanceOfType(pEditor) Then Return pEditor
                Return MyBase.GetEditor(editorBaseType)
            End Function
        End Class

        ' Drop-down of fixed values for a property with an item list.
        Private Class ItemListConverter
            Inherits TypeConverter

            Private ReadOnly pItems As List(Of String)
            Private ReadOnly pInner As TypeConverter

            Public Sub New(Items As List(Of String), ValueType As Type)
                pItems = Items
                pInner = TypeDescriptor.GetConverter(ValueType)
            End Sub
            Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
                Return True
            End Function
            Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
                Return True
            End Function
            Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection
                Return New StandardValuesCollection(pItems.ToArray())
            End Function
            Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
                Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
            End Function
            Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
                If TypeOf value Is String Then
                    If pInner IsNot Nothing AndAlso pInner.CanConvertFrom(GetType(String)) Then Return pInner.ConvertFrom(context, culture, value)
                    Return value
                End If
                Return MyBase.ConvertFrom(context, culture, value)
            End Function
            Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
                If destinationType Is GetType(String) Then Return If(value, "").ToString
                Return MyBase.ConvertTo(context, culture, value, destinationType)
            End Function
        End Class

    End Class

End Namespace
