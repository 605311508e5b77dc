<%@ Application Inherits="StoreExample.Global" %>
