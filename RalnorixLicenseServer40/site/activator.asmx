<%@ WebService Class="Ralnorix.LicenseServer40.Web.Activator, RalnorixLicenseServer40" %>
