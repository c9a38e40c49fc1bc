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
        m_TagProps.Add(New ClassProperty("EnableDemoMode", "HideMe", "", GetType(Boolean), CBool(False)))
        m_TagProps.Add(New ClassProperty("MaintenanceExpired", "HideMe", "", GetType(Boolean), CBool(False)))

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
                EnumValues(cnt) = CStr(1)
            Else
                EnumValues(cnt) = CStr(0)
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
        Dim PropVals1(Props.Count - 1) As String
        Dim PropVals2(Props.Count - 1) As String
        Dim PropVals3(Props.Count - 1) As String
        Dim PropVals4(Props.Count - 1) As Type
        Dim PropVals5(Props.Count - 1) As String
        Dim PropVals6(Props.Count - 1) As Object
        Dim PropVals7(Props.Count - 1) As ClassProperty.ePropInputType
        Dim PropVals8(Props.Count - 1) As String
        Dim PropVals9 As String()
        Dim PropVals10(Props.Count - 1) As String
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
                PropVals1(cnt) = TProp.PropName
                PropVals2(cnt) = TProp.PropDescription
                PropVals3(cnt) = TProp.PropHelp
                PropVals7(cnt) = TProp.PropInputType
                PropVals8(cnt) = TProp.PropBinding
                PropVals10(cnt) = TProp.PropUnits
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
                ReDim Preserve PropVals9(EnumSettings.Length * 3 - 1)
                Dim cnt3 As Integer = 0

                For Each finfo In EnumSettings
                    'Variant type
                    PropVals9(cnt3) = CStr(Convert.ChangeType(finfo.GetValue(TProp.PropValue), GetType(UInt64)))
                    cnt3 += 1

                    'Display Name used by HTML
                    PropVals9(cnt3) = finfo.Name.ToString
                    cnt3 += 1

                    'Selected item
                    If finfo.Name.ToString = TestVal Then
                        PropVals9(cnt3) = "1"
                    Else
                        PropVals9(cnt3) = "0"
                    End If
                    cnt3 += 1
                Next

                If UseProtobuf Then
                    NextProp.PropertyType = GetType(Enumerable).ToString
                    NextProp.OASValue = New OAS_Value(PropVals9)
                Else
                    PropVals4(cnt) = GetType(Enumerable)
                    PropVals6(cnt) = PropVals9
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
                    PropVals4(cnt) = TProp.PropType
                    PropVals6(cnt) = TProp.PropValue
                End If
            End If

            If Version >= 2 AndAlso Not UseProtobuf Then
                If PropVals4(cnt) Is Nothing Then
                    PropVals5(cnt) = "blank"
                Else
                    PropVals5(cnt) = PropVals4(cnt).ToString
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
            'Version 2 passes the PropVals5 string value instead of the type.
            'We need to send all for backwards compatibile until the next major release of
            'OASHOST along with OASOTG
            Dim RetVal(8) As Object
            RetVal(0) = PropVals1
            RetVal(1) = PropVals2
            RetVal(2) = PropVals3
            If Version >= 2 Then
                RetVal(3) = PropVals5
            Else
                RetVal(3) = PropVals4
            End If
            RetVal(4) = PropVals6
            RetVal(5) = PropVals7  ' <- using integer as return to not try to load another driver
            RetVal(6) = PropVals8
            RetVal(7) = PropVals10
            Return RetVal
        End If
    End Function

End Class
