<%@ Page %>
<!DOCTYPE html>
<html><body>An error occurred. Please sign in again.</body></html>
