<%@ WebHandler Class="licenseCalcDownloadPDF" %>
