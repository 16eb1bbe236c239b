' Builds the default property definitions for three configuration screens: a data route, the
' license panel and cloud server hosting. It does this by calling the Add*, BeginTab and EndTab
' helpers, which collect entries into the shared m_TagProps list that each function then returns.
' The order of the calls sets the order of the entries, and each tab section is bracketed by a
' BeginTab/EndTab pair. Many entries carry a visibility string that names other properties in the
' same list, combining conditions with ! and &. Because all three functions return the same
' m_TagProps field, what a caller receives also depends on what that list held before the call.
Imports Microsoft.VisualBasic.CallType
Imports BrateRa
Imports BrateRa.ClassProperty
Imports Newtonsoft.Json
Imports System.Collections.Concurrent
Imports System.IO.Ports
Imports MongoDB.Driver.Core.Servers
Imports Google.Protobuf.Reflection
Imports System.ComponentModel

Partial Public Class ClassOASProperties

    ''' <summary>
    ''' Route Name is added before the first BeginTab, so it sits outside both the Common and Tags
    ''' sections.
    ''' </summary>
    Public Function GetDefaultDataRouteConfig() As List(Of BrateRa.ClassProperty)
        AddStr("Name", "Route Name", "The name used To identify the data route group." & vbCrLf &
                  "The name will be used for reference for .NET and REST API programmatic methods, and will appear in System Errors if an error occurs.", "")
        BeginTab("TabCommon", "Common", "appbar.Common.png")
        ' RouteActive is visible only while UseTagValueToActivateRoute is unchecked, and
        ' TagForActivateRoute only while it is checked. Only one way of activating the route is
        ' shown at a time.
        AddBool("RouteActive", "Route Active", "Must be enabled for the data route to be active." & vbCrLf &
             "The data route group's active state can also be controled dynamically with a Boolean Tag with the Activate Route with Tag property", True, "Visible,!UseTagValueToActivateRoute.IsChecked")
        AddBool("UseTagValueToActivateRoute", "Activate Route with Tag -->", "Enable and disable the data route group with a Boolean Tag.", False)
        AddStr("TagForActivateRoute", "", "Tag that will enable and disable the data route group when the Activate Route with Tag is enabled.", ePropInputType.Tag, "Visible,UseTagValueToActivateRoute.IsChecked")
        ' The names after "RouteType." in the condition strings below match enum member names such
        ' as Event_x_Driven, Continuous and Specific_x_Time_x_of_x_Day. Renaming an enum member
        ' means updating every string that mentions it.
        AddEnum(Of RouteTypes)("RouteType", "Route Type", "How the route is triggered: on an event, continuously, at a time of day, or on a source/destination change.", RouteTypes.Event_x_Driven, "").Detail("Event Driven: a Boolean tag transitioning False to True, True to False, or both triggers the route; a number or string tag also triggers when its value changes to non-zero." & vbCrLf &
                                                                                                                                                             "Continuous: runs at the Route Rate in seconds." & vbCrLf &
                                                                                                                                                             "Specific Time Of Day: runs once per day at the set time." & vbCrLf &
                                                                                                                                                             "Destination Change: a change on a destination tag writes from that tag's sources." & vbCrLf &
                                                                                                                                                             "Source Change: a change on a source tag writes to all destinations that use it."
                                                                                                                                                             ).Doc("data-route")
        AddStr("TagForEventDrivenRoute", "Trigger Tag", "The tag that triggers an Event Driven route.", ePropInputType.Tag, "Visible,RouteType.Event_x_Driven").Detail("A Boolean tag triggers on a transition False to True, True to False, or both. A number tag also triggers whenever its value changes to non-zero.")
        ' This entry defaults to False_x_to_x_True and, like the trigger tag above, is shown only
        ' when RouteType is Event_x_Driven.
        AddEnum(Of EventRouteTypes)("EventDrivenDigitalRouteType", "Digital Trigger Type", "A Boolean Tag can be defined to trigger with transition from False to True, True to False, or both.  An Integer Tag can also be used to Trigger the data route when its value changes and is not a value of 0.", EventRouteTypes.False_x_to_x_True, "Visible,RouteType.Event_x_Driven")
        AddTime("TimeOfDayToRouteData", "Time of Day", "The time the data route will occur when the Route Type is set to Specific Time of Day.", "Visible,RouteType.Specific_x_Time_x_of_x_Day")
        ' RouteRate defaults to 1 second. When RouteType is Continuous and the checkbox below is
        ' unchecked, RouteRate is shown. Checking UseTagValueForRouteRate swaps RouteRate for
        ' TagForRouteRate, because the two conditions differ only by the ! before the checkbox
        ' name.
        AddDouble("RouteRate", "Route Rate", "The data route frequency in seconds for Continuous Route Type.", 1, "Visible,RouteType.Continuous & !UseTagValueForRouteRate.IsChecked", "Seconds")
        AddBool("UseTagValueForRouteRate", "Set Route Rate with Tag -->", "When enabled the data route rate can be dynamically set with a Tag Parameter value.", False, "Visible,RouteType.Continuous")
        AddStr("TagForRouteRate", "", "Tag name and variable to assign to data route rate when Route Rate is set with Tag.", ePropInputType.Tag, "Visible,RouteType.Continuous & UseTagValueForRouteRate.IsChecked")

        EndTab("Common")

        BeginTab("TabTags", "Tags", "appbar.Tag.png")

        ' All route tags are held in one object entry of the DataRouteTagGroup input type, which
        ' is the only entry in the Tags tab.
        AddObject("DataRouteTags", "Data Route Tags", "Each destination tag to write to on local or remote " & OEMSettings.OEM_Engine_Service, ePropInputType.DataRouteTagGroup)

        EndTab("Tags")
        Return m_TagProps
    End Function
    Public Function GetDefaultLicenseConfig() As List(Of BrateRa.ClassProperty)

        ' The condition on this label names VersionUpdate, a hidden flag that is added further
        ' down the same list.
        AddStr("UpdateStatus", "", "", "Update in progress." & vbCrLf &
               "Do not close Configure application during update process.", ePropInputType.Label, "Visible,VersionUpdate.IsChecked")

        ' Every action entry from here through UpdateOASVersion is hidden when
        ' RunningUnderLicenseHost or RunningUnderLicenseHub is checked. Demo activation also needs
        ' EnableDemoMode on, while maintenance update and license move need it off.
        AddObject("ActivateDemo", " -->", "", ePropInputType.LicenseDemo, "Visible,EnableDemoMode.IsChecked & !RunningUnderLicenseHost.IsChecked & !RunningUnderLicenseHub.IsChecked")
        AddObject("UpdateMaintenance", " -->", "", ePropInputType.LicenseMaintenance, "Visible,!EnableDemoMode.IsChecked & !RunningUnderLicenseHost.IsChecked & !RunningUnderLicenseHub.IsChecked")
        AddObject("ElectronicActivation", " -->", "", ePropInputType.LicenseFingerprint, "Visible,!RunningUnderLicenseHost.IsChecked & !RunningUnderLicenseHub.IsChecked")
        AddObject("ManualActivation", " -->", "", ePropInputType.LicenseManual, "Visible,!RunningUnderLicenseHost.IsChecked & !RunningUnderLicenseHub.IsChecked")
        AddObject("MoveLicense", " -->", "", ePropInputType.LicenseMove, "Visible,!EnableDemoMode.IsChecked & !RunningUnderLicenseHost.IsChecked & !RunningUnderLicenseHub.IsChecked")
        AddObject("UpdateOASVersion", "", "", ePropInputType.UpdateVersion, "Visible,!RunningUnderLicenseHost.IsChecked & !RunningUnderLicenseHub.IsChecked & !RunningUnderLicenseHub.IsChecked")

        ' These flags have the display name HideMe and empty descriptions, and they supply the
        ' values that the condition strings in this list test.
        AddBool("EnableDemoMode", "HideMe", "", False)
        AddBool("RunningUnderLicenseHost", "HideMe", "", False)
        AddBool("RunningUnderLicenseHub", "HideMe", "", False)
        AddBool("MaintenanceExpired", "HideMe", "", False)
        AddBool("VersionUpdate", "HideMe", "", False)

        ' LicenseCode is hidden only under the license hub flag, while LicenseKey is hidden under
        ' either flag. With only RunningUnderLicenseHost checked, the code stays visible but the
        ' key field does not.
        AddStr("LicenseCode", "License Code", "Copy and paste this code to " & OEMSettings.OEM_Support_Email & " for manual activation.", ePropInputType.Text_String, "Visible,!RunningUnderLicenseHub.IsChecked")
        AddStr("LicenseKey", "License Key", "Paste a License Key here for manual activation.", ePropInputType.License, "Visible,!RunningUnderLicenseHost.IsChecked & !RunningUnderLicenseHub.IsChecked").Detail("Copy the key from its source and paste it into this field, then Save - do not type it by hand; the key is long and typing risks an error.")


        ' Each of these two labels is shown only when its matching flag is checked. They take the
        ' place of the action entries that the same flags hide above.
        AddStr("RunningUnderLicenseHostMessage", "Container license controlled by OAS License Host", "", "==============================================" & vbCrLf &
                "The license is controlled by OAS License Host" & vbCrLf &
                "Use Configure-Container License to update license." & vbCrLf &
                "==============================================", ePropInputType.Label, "Visible,RunningUnderLicenseHost.IsChecked")
        AddStr("RunningUnderLicenseHubMessage", "Server license controlled by OAS License Hub", "", "==============================================" & vbCrLf &
                "The license is controlled by OAS License Hub and cannot be modified." & vbCrLf &
                "==============================================", ePropInputType.Label, "Visible,RunningUnderLicenseHub.IsChecked")
        ' These three labels are added with empty display text and no condition string, so their
        ' visibility does not depend on any flag.
        AddStr("LicenseInfo", "", "", ePropInputType.Label)
        AddStr("EnabledProducts", "-->", "", ePropInputType.Label)
        AddStr("DisabledProducts", "", "", ePropInputType.Label)


        Return m_TagProps
    End Function
    ''' <summary>
    ''' Name is added with only a key and the display name HideMe. EnableHosting defaults to off,
    ''' Server uses the IP address input type, and HostingName defaults to an empty string.
    ''' </summary>
    Public Function GetDefaultLiveDataCloudServersConfig() As List(Of BrateRa.ClassProperty)
        AddStr("Name", "HideMe")
        AddBool("EnableHosting", "Enable Hosting", "Enable this service for hosting through the specified Live Data Cloud Server.", False)
        AddStr("Server", "Server", "The Network Node Name, IP Address, or registered Domain Name of the Live Data Cloud Server to host data through.", ePropInputType.IP_x_Address)
        AddStr("HostingName", "Hosting Name", "The unique name that will identify this service when clients browse available Live Data Cloud servers.  This name should be unique for the Live Data Cloud Server.", "")

        Return m_TagProps

    End Function

End Class
