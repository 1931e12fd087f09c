Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Settings are rows of name and value: HOSPITALSETTINGS for the hospital of the connection,
    ''' DOCTORSETTINGS for each doctor. A name that has no row keeps the property's default.
    ''' </summary>
    Public Class SettingsBLL

        ''' <summary>
        ''' Builds a T from name and value rows: column 0 is matched, ignoring case, to a public
        ''' instance property of T, and column 1 is converted to that property's type. Enums are
        ''' parsed by name, ignoring case. Other types go through the Visual Basic ChangeType
        ''' conversion, so a row ("X", "20") sets an Integer property X to 20. When a name appears
        ''' twice, the later row wins. A value that does not parse or convert throws and stops the
        ''' fill.
        ''' </summary>
        Private Shared Function Fill(Of T As New)(ByVal dt As DataTable) As T
            Dim oDto As New T
            For Each dr As DataRow In dt.Rows
                ' Appending "" turns a DBNull name into an empty string. An empty string matches
                ' no property, so that row is skipped like any unknown name.
                Dim oProp As PropertyInfo = GetType(T).GetProperty(dr(0) & "", BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                ' Skipping unknown names and NULL values is what leaves those properties at the
                ' defaults of New T.
                If oProp Is Nothing OrElse IsDBNull(dr(1)) Then Continue For
                If oProp.PropertyType.IsEnum Then
                    oProp.SetValue(oDto, [Enum].Parse(oProp.PropertyType, dr(1), True))
                Else
                    oProp.SetValue(oDto, Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(dr(1), oProp.PropertyType))
                End If
            Next
            Return oDto
        End Function

        Public Function GetHospitalSettings() As HospitalSettingsDto
            Return Fill(Of HospitalSettingsDto)(DataAccess.GetDataTable("SELECT HS_NAME, HS_VALUE FROM HOSPITALSETTINGS"))
        End Function

        Public Function GetHospitalSettingsForApi() As HospitalSettingsDto
            Return GetHospitalSettings()
        End Function

        Public Function GetDoctorSettings(ByVal sDoctorCode As String) As DoctorSettingsDto
            ' The doctor code is bound as @p0, so only that doctor's rows are read.
            Return Fill(Of DoctorSettingsDto)(DataAccess.GetDataTable("SELECT DS_NAME, DS_VALUE FROM DOCTORSETTINGS WHERE DO_CODE = @p0", sDoctorCode))
        End Function

    End Class

End Namespace
