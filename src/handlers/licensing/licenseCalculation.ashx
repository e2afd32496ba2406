<%@ WebHandler Class="licenseCalculation" %>
