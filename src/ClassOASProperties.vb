Imports System.Reflection
Imports OAS_DriverLibrary

Public Class ClassOASProperties
    Private m_TagProps As New List(Of ClassProperty)

    Public Function GetDefaultLicenseConfig() As List(Of ClassProperty)
        'Options for Maintenance expired and license activation
        m_TagProps.Add(New ClassProperty("ActivateDemo", " -->", "", GetType(Object), Nothing, ClassProperty.ePropInputType.ButtonActivateDemo, "Visible,EnableDemoMode.IsChecked"))
        m_TagProps.Add(New ClassProperty("UpdateMaintenance", " -->", "", GetType(Object), Nothing, ClassProperty.ePropInputType.ButtonUpdateMaintenance, "Visible,!EnableDemoMode.IsChecked"))
        m_TagProps.Add(New ClassProperty("ElectronicActivation", " -->", "", GetType(Object), Nothing, ClassProperty.ePropInputType.ButtonElectronicActivation))
        m_TagProps.Add(New ClassProperty("ManualActivation", " -->", "", GetType(Object), Nothing, ClassProperty.ePropInputType.ButtonManualActivation))

        'Moving license info
        m_TagProps.Add(New ClassProperty("MoveLicense", "", "", GetType(Object), Nothing, ClassProperty.ePropInputType.ButtonMoveLicense, "Visible,!EnableDemoMode.IsChecked"))

        'OASHost fields
        m_TagProps.Add(New ClassProperty("EnableDemoMode", "HideMe", "", GetType(Boolean), False))
        m_TagProps.Add(New ClassProperty("MaintenanceExpired", "HideMe", "", GetType(Boolean), False))

        'Manual activation info
        m_TagProps.Add(New ClassProperty("LicenseCode", "License Code", $"Copy and paste this code to {OEM_Support_Email} for manual activation.", GetType(String), "", ClassProperty.ePropInputType.AutoTextReadOnly))
        m_TagProps.Add(New ClassProperty("LicenseKey", "License Key", "This field can be used to enter a License Key provide for manual activation.  Do copy the License Key from the source and paste into this field before select Save.  Typing manually could result in error as there are a lot of digits in the License Key.", GetType(String), "", ClassProperty.ePropInputType.AutoTextInput))

        'Screen display info
        m_TagProps.Add(New ClassProperty("LicenseInfo", "", "", GetType(String), "", ClassProperty.ePropInputType.HTMLLabel))
        m_TagProps.Add(New ClassProperty("EnabledProducts", "-->", "", GetType(String), Nothing, ClassProperty.ePropInputType.HTMLLabel))
        m_TagProps.Add(New ClassProperty("DisabledProducts", "", "", GetType(String), Nothing, ClassProperty.ePropInputType.HTMLLabel))
        Return m_TagProps
    End Function


    Public Function CreateDelayedEnumProp(ControlName As String, EnumStrings() As String, SelectedItem As String) As ClassProperty
        Dim NewProp As New ClassProperty
        Dim cnt As Integer
        Dim LoadVal As Integer = 0
        Dim EnumValues(EnumStrings.Length * 3 - 1) As String

        'Fill in values for this property, so when it actually gets set, it's not empty.
        NewProp.PropName = ControlName
        NewProp.PropType = GetType(Enumerable)
        NewProp.PropInputType = ClassProperty.ePropInputType.Manual
        For Each eVals In EnumStrings
            'Variant type
            EnumValues(cnt) = CStr(LoadVal)
            cnt += 1

            'Display Name used by HTML
            EnumValues(cnt) = eVals
            cnt += 1

            'Selected item
            If eVals = SelectedItem Then
                EnumValues(cnt) = "1"
            Else
                EnumValues(cnt) = "0"
            End If
            cnt += 1
            LoadVal += 1
        Next

        NewProp.PropValue = EnumValues
        Return NewProp
    End Function

    Public Function ConvertPropertiesToArray(Props As List(Of ClassProperty), Version As Integer, UseProtobuf As Boolean) As Object
        'Build proprety array to send back to clients
        Dim TProp As New ClassProperty
        Dim PropNames(Props.Count - 1) As String
        Dim PropDescriptions(Props.Count - 1) As String
        Dim PropHelps(Props.Count - 1) As String
        Dim PropTypes(Props.Count - 1) As Type
        Dim PropTypeNames(Props.Count - 1) As String
        Dim PropValues(Props.Count - 1) As Object
        Dim PropInputTypes(Props.Count - 1) As ClassProperty.ePropInputType
        Dim PropBindings(Props.Count - 1) As String
        Dim PropEnumValues As String()
        Dim PropUnits(Props.Count - 1) As String
        Dim ProtoPropVals(Props.Count - 1) As OAS_Property
        Dim cnt As Integer

        For Each TProp In Props
            Dim NextProp As New OAS_Property
            If UseProtobuf Then
                NextProp.Name = TProp.PropName
                NextProp.Description = TProp.PropDescription
                NextProp.Help = TProp.PropHelp
                Dim itype As Integer = TProp.PropInputType
                NextProp.InputType = itype
                NextProp.Binding = TProp.PropBinding
                NextProp.Units = TProp.PropUnits
            Else
                'Retrieve and initialize all the OASPROperty items
                PropNames(cnt) = TProp.PropName
                PropDescriptions(cnt) = TProp.PropDescription
                PropHelps(cnt) = TProp.PropHelp
                PropInputTypes(cnt) = TProp.PropInputType
                PropBindings(cnt) = TProp.PropBinding
                PropUnits(cnt) = TProp.PropUnits
            End If

            'For version 2 or greater prop types are strings, version 1 is reflection info
            'Special case for enumeration, pass back a displayable in version 3 which is a tuple of three fields
            'KeyValue, DisplayName, and IsSelected (integer).  Version 2 does not support this.
            'For, OAS, pass back VariantType instead of ENUM so that the client doesn't
            'have to load known enumeration types.
            If TypeOf TProp.PropValue Is [Enum] Then
                Dim EnumReflection As Type = TProp.PropValue.GetType
                EnumReflection.GetMembers(BindingFlags.Public Or BindingFlags.Static)
                Dim EnumSettings As FieldInfo() = EnumReflection.GetFields(BindingFlags.Public Or BindingFlags.Static)
                Dim finfo As FieldInfo
                Dim TestVal As String = TProp.PropValue.ToString

                'Three entries per value
                ReDim Preserve PropEnumValues(EnumSettings.Length * 3 - 1)
                Dim cnt3 As Integer = 0

                For Each finfo In EnumSettings
                    'Variant type
                    PropEnumValues(cnt3) = CStr(Convert.ChangeType(finfo.GetValue(TProp.PropValue), GetType(UInt64)))
                    cnt3 += 1

                    'Display Name used by HTML
                    PropEnumValues(cnt3) = finfo.Name.ToString
                    cnt3 += 1

                    'Selected item
                    If finfo.Name.ToString = TestVal Then
                        PropEnumValues(cnt3) = "1"
                    Else
                        PropEnumValues(cnt3) = "0"
                    End If
                    cnt3 += 1
                Next

                If UseProtobuf Then
                    NextProp.PropertyType = GetType(Enumerable).ToString
                    NextProp.OASValue = New OAS_Value(PropEnumValues)
                Else
                    PropTypes(cnt) = GetType(Enumerable)
                    PropValues(cnt) = PropEnumValues
                End If

            Else
                If UseProtobuf Then
                    If TProp.PropType Is Nothing Then
                        NextProp.PropertyType = "blank"
                    Else
                        NextProp.PropertyType = TProp.PropType.ToString
                    End If

                    NextProp.OASValue = New OAS_Value(TProp.PropValue)
                Else
                    PropTypes(cnt) = TProp.PropType
                    PropValues(cnt) = TProp.PropValue
                End If
            End If

            If Version >= 2 AndAlso Not UseProtobuf Then
                If PropTypes(cnt) Is Nothing Then
                    PropTypeNames(cnt) = "blank"
                Else
                    PropTypeNames(cnt) = PropTypes(cnt).ToString
                End If
            End If

            If UseProtobuf Then
                ProtoPropVals(cnt) = NextProp
            End If

            cnt += 1
        Next

        If UseProtobuf Then
            Return ProtoPropVals
        Else
            'Version 2 passes the PropTypeNames string value instead of the type.
            'We need to send all for backwards compatibile until the next major release of
            'OASHOST along with OASOTG
            Dim RetVal(8) As Object
            RetVal(0) = PropNames
            RetVal(1) = PropDescriptions
            RetVal(2) = PropHelps
            If Version >= 2 Then
                RetVal(3) = PropTypeNames
            Else
                RetVal(3) = PropTypes
            End If
            RetVal(4) = PropValues
            RetVal(5) = PropInputTypes  ' <- using integer as return to not try to load another driver
            RetVal(6) = PropBindings
            RetVal(7) = PropUnits
            Return RetVal
        End If
    End Function

End Class
