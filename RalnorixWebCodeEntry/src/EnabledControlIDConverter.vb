' Supplies a design-time type converter for a string property: the user can type any text or pick
' from a drop-down of IDs of other web controls on the same design surface that have an Enabled
' property. GetStandardValuesSupported turns the drop-down on, GetStandardValuesExclusive keeps
' free typing allowed, and GetStandardValues builds the list from the root Web Forms designer's
' container.
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.Design
Imports System.Collections.Generic
Imports System.ComponentModel.Design
Imports System.Security.Permissions
Imports System.Globalization

Public Class EnabledControlIDConverter
    Inherits TypeConverter

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        Return (sourceType Is GetType(String))
    End Function 'CanConvertFrom

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
        ' Nothing converts to an empty string instead of raising an error.
        If (value Is Nothing) Then
            Return String.Empty
        End If
        ' Only a value whose exact type is String passes through; anything else reaches
        ' GetConvertFromException, which throws.
        If (value.GetType() Is GetType(String)) Then
            Return CStr(value)
        End If
        Throw GetConvertFromException(value)
    End Function 'ConvertFrom

    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        Dim controls As New List(Of String)()

        If context IsNot Nothing Then
            Dim designer As WebFormsRootDesigner = Nothing
            Dim host As IDesignerHost = CType(context.GetService(GetType(IDesignerHost)), IDesignerHost)
            If host IsNot Nothing Then
                Dim root As IComponent = host.RootComponent
                If root IsNot Nothing Then
                    designer = TryCast(host.GetDesigner(root), WebFormsRootDesigner)
                End If
            End If
            ' With no Web Forms root designer, or a locked designer view, the list stays empty.
            If (designer IsNot Nothing AndAlso Not designer.IsDesignerViewLocked) Then
                Dim comps As ComponentCollection = context.Container.Components
                For Each comp As Object In comps
                    Dim webcontrol As WebControl = TryCast(comp, WebControl)
                    If webcontrol IsNot Nothing Then
                        ' Leaves out the control whose property is being edited, so it cannot
                        ' point at itself.
                        If (comp IsNot context.Instance) Then
                            ' Enabled is looked up by reflection on each control's runtime type.
                            If webcontrol.GetType().GetProperty("Enabled") IsNot Nothing Then
                                controls.Add(webcontrol.ID)
                            End If
                        End If
                    End If
                Next
            End If
        End If
        Return New TypeConverter.StandardValuesCollection(controls)
    End Function 'GetStandardValues

    Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        ' False lets the user enter an ID that is not in the offered list.
        Return False
    End Function 'GetStandardValuesExclusive

    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function 'GetStandardValuesSupported

End Class
