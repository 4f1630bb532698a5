''' <summary>
''' Feature item extended with a name, a route kind and a label. The copying constructor fills the
''' item settings from another feature and takes the name exactly as given. Two keys are equal only
''' when their base items match, their names match ignoring case, and their kinds match.
''' </summary>
Friend NotInheritable Class RouteKey
    Inherits Item
    Implements IEquatable(Of RouteKey)

    Friend _name As String
    ''' <summary>
    ''' Starts as Primary, the zero value, unless code elsewhere assigns it.
    ''' </summary>
    Friend _kind As RouteKind
    ''' <summary>
    ''' Takes no part in equality.
    ''' </summary>
    Friend _label As String

    Friend Enum RouteKind As Byte
        Primary
        Secondary
        Tertiary
    End Enum

    Friend Sub New()
    End Sub

    Friend Sub New(ByVal feature As Item, ByVal unverifiedID As String)
        Me.SetFeatureID(feature.GetFeatureID)
        Me.SetFeatureID(feature?.GetParentID)
        Me.SetVersion(feature?.GetVersion)
        Me.SetLogOutPeriod(feature?.GetLogOutPeriod)
        Me.SetExpiry(feature?.GetExpiry)
        Me.SetDescription(feature?.GetDescription)
        Me.SetFeatureType(feature?.GetFeatureType)
        Me.SetSupportType(feature?.GetSupportType)
        Me.SetSupportEntity(feature?.GetSupportEntity)
        Me.SetNumberOfClients(feature?.GetNumberOfClients)
        Me.SetDeliveryStatus(feature?.GetDeliveryStatus)
        Me.SetDeliveryEntity(feature?.GetDeliveryEntity)
        Me.SetFeatureID(feature?.GetOwnerID)
        Me._name = unverifiedID
    End Sub

    ''' <summary>
    ''' For example, names Alpha and ALPHA with equal kinds and equal base items compare equal. A
    ''' Nothing argument yields False.
    ''' </summary>
    Public Overloads Function Equals(ByVal obj As RouteKey) As Boolean Implements IEquatable(Of RouteKey).Equals
        If obj Is Nothing Then
            Return False
        End If

        Dim equalId = _name.ToLower = obj._name.ToLower

        Return MyBase.Equals(CType(obj, Item)) And equalId And _kind = obj._kind
    End Function

    ''' <summary>
    ''' Objects that are not RouteKey instances, including Nothing, are unequal; otherwise the typed
    ''' overload decides.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If (obj Is Nothing) Then
            Return False
        End If

        Dim feat_obj As RouteKey
        feat_obj = TryCast(obj, RouteKey)
        If (feat_obj Is Nothing) Then
            Return False
        Else
            Return Equals(feat_obj)
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return MyBase.GetHashCode + _name.GetHashCode + _kind.GetHashCode
    End Function
End Class
