<%@ WebHandler Class="licenseCalcHardCopies" %>
