<%@ WebService Class="StoreExample.WebFarmServices" %>
