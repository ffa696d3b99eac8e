<%@ WebService Class="Welnovel.DNN.Modules.DMX.Webservice.Service" %>
