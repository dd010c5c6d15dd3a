namespace DalleMex.AssaAbloyAccessControlInterface8 {
    using System;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://xml.assaabloy.com/dsr/2.0", ConfigurationName="AssaAbloyAccessControlInterface8.AccessControlInterface")]
    public interface AccessControlInterface {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyDayExceptionGroupReque" +
            "st", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyDayExceptionGroupRes" +
            "ponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyDayExceptionGroup" +
            "/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        modifyDayExceptionGroupResponse modifyDayExceptionGroup(modifyDayExceptionGroup request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyDayExceptionGroupReque" +
            "st", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyDayExceptionGroupRes" +
            "ponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.modifyDayExceptionGroupResponse> modifyDayExceptionGroupAsync(modifyDayExceptionGroup request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findSchedulesRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findSchedulesResponse" +
            "")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findSchedules/Fault/Door" +
            "ServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="schedules")]
        findSchedulesResponse findSchedules(findSchedules request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findSchedulesRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findSchedulesResponse" +
            "")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.findSchedulesResponse> findSchedulesAsync(findSchedules request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeScheduleRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeScheduleRe" +
            "sponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeSchedule/Fault/Door" +
            "ServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        removeScheduleResponse removeSchedule(removeSchedule request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeScheduleRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeScheduleRe" +
            "sponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.removeScheduleResponse> removeScheduleAsync(removeSchedule request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayPeriodFromScheduleR" +
            "equest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayPeriodFromSch" +
            "eduleResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayPeriodFromSchedul" +
            "e/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        removeDayPeriodFromScheduleResponse removeDayPeriodFromSchedule(removeDayPeriodFromSchedule request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayPeriodFromScheduleR" +
            "equest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayPeriodFromSch" +
            "eduleResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.removeDayPeriodFromScheduleResponse> removeDayPeriodFromScheduleAsync(removeDayPeriodFromSchedule request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAccessPointModeReques" +
            "t", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAccessPointModeRespo" +
            "nse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAccessPointMode/Fa" +
            "ult/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        removeAccessPointModeResponse removeAccessPointMode(removeAccessPointMode request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAccessPointModeReques" +
            "t", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAccessPointModeRespo" +
            "nse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.removeAccessPointModeResponse> removeAccessPointModeAsync(removeAccessPointMode request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/pulseOpenRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/pulseOpenResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/pulseOpen/Fault/DoorServ" +
            "iceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        pulseOpenResponse pulseOpen(pulseOpen request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/pulseOpenRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/pulseOpenResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.pulseOpenResponse> pulseOpenAsync(pulseOpen request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyDayPeriodRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyDayPeriod" +
            "Response")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyDayPeriod/Fault/Do" +
            "orServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        modifyDayPeriodResponse modifyDayPeriod(modifyDayPeriod request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyDayPeriodRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyDayPeriod" +
            "Response")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.modifyDayPeriodResponse> modifyDayPeriodAsync(modifyDayPeriod request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/setDateTimeRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/setDateTimeRes" +
            "ponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/setDateTime/Fault/Doo" +
            "rServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        setDateTimeResponse setDateTime(setDateTime request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/setDateTimeRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/setDateTimeRes" +
            "ponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.setDateTimeResponse> setDateTimeAsync(setDateTime request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findAuthorizationsRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findAuthoriza" +
            "tionsResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findAuthorizations/Faul" +
            "t/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="authorizations")]
        findAuthorizationsResponse findAuthorizations(findAuthorizations request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findAuthorizationsRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findAuthoriza" +
            "tionsResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.findAuthorizationsResponse> findAuthorizationsAsync(findAuthorizations request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAccessPointsFromAutho" +
            "rizationRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAccess" +
            "PointsFromAuthorizationResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAccessPointsFro" +
            "mAuthorization/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        removeAccessPointsFromAuthorizationResponse removeAccessPointsFromAuthorization(removeAccessPointsFromAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAccessPointsFromAutho" +
            "rizationRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAccess" +
            "PointsFromAuthorizationResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.removeAccessPointsFromAuthorizationResponse> removeAccessPointsFromAuthorizationAsync(removeAccessPointsFromAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAuthorizationRequest" +
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAuthorizationResponse" +
            "")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAuthorization/" +
            "Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        removeAuthorizationResponse removeAuthorization(removeAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAuthorizationRequest" +
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAuthorizationResponse" +
            "")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.removeAuthorizationResponse> removeAuthorizationAsync(removeAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addAuthorizationRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addAuthorizat" +
            "ionResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addAuthorization/Fault/" +
            "DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="return")]
        addAuthorizationResponse addAuthorization(addAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addAuthorizationRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addAuthorizat" +
            "ionResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.addAuthorizationResponse> addAuthorizationAsync(addAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptionToDayExcepti" +
            "onGroupRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptio" +
            "nToDayExceptionGroupResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptionToDayEx" +
            "ceptionGroup/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        addDayExceptionToDayExceptionGroupResponse addDayExceptionToDayExceptionGroup(addDayExceptionToDayExceptionGroup request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptionToDayExcepti" +
            "onGroupRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptio" +
            "nToDayExceptionGroupResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.addDayExceptionToDayExceptionGroupResponse> addDayExceptionToDayExceptionGroupAsync(addDayExceptionToDayExceptionGroup request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getLogsByDateRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getLogsByDateR" +
            "esponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getLogsByDate/Fault/D" +
            "oorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="logEntry")]
        getLogsByDateResponse getLogsByDate(getLogsByDate request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getLogsByDateRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getLogsByDateR" +
            "esponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.getLogsByDateResponse> getLogsByDateAsync(getLogsByDate request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getNewLogsRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getNewLogsRespons" +
            "e")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getNewLogs/Fault/Doo" +
            "rServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="logEntry")]
        getNewLogsResponse getNewLogs(getNewLogs request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getNewLogsRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getNewLogsRespons" +
            "e")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.getNewLogsResponse> getNewLogsAsync(getNewLogs request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyAccessPointModeReques" +
            "t", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyAccessPointModeRespo" +
            "nse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyAccessPointMode/Fa" +
            "ult/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        modifyAccessPointModeResponse modifyAccessPointMode(modifyAccessPointMode request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyAccessPointModeReques" +
            "t", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyAccessPointModeRespo" +
            "nse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.modifyAccessPointModeResponse> modifyAccessPointModeAsync(modifyAccessPointMode request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findDayExceptionGroupsRequest" +
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findDayExceptionGroupsResp" +
            "onse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findDayExceptionGroups" +
            "/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="dayExceptionGroups")]
        findDayExceptionGroupsResponse findDayExceptionGroups(findDayExceptionGroups request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findDayExceptionGroupsRequest" +
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findDayExceptionGroupsResp" +
            "onse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.findDayExceptionGroupsResponse> findDayExceptionGroupsAsync(findDayExceptionGroups request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayExceptionRequest"+
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayExceptionRespons" +
            "e")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayException/Fa" +
            "ult/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        removeDayExceptionResponse removeDayException(removeDayException request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayExceptionRequest"+
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayExceptionRespons" +
            "e")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.removeDayExceptionResponse> removeDayExceptionAsync(removeDayException request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findDayPeriodsRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findDayPeri" +
            "odsResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findDayPeriods/Fault/" +
            "DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="dayPeriods")]
        findDayPeriodsResponse findDayPeriods(findDayPeriods request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findDayPeriodsRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findDayPeri" +
            "odsResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.findDayPeriodsResponse> findDayPeriodsAsync(findDayPeriods request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findAccessPointModesReques" +
            "t", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findAccessPointModesRespo" +
            "nse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findAccessPointModes/F" +
            "ault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="accessPointModes")]
        findAccessPointModesResponse findAccessPointModes(findAccessPointModes request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findAccessPointModesReques" +
            "t", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findAccessPointModesRespo" +
            "nse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.findAccessPointModesResponse> findAccessPointModesAsync(findAccessPointModes request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/deleteAllOrphanEntitiesRequ" +
            "est", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/deleteAllOrphanEntitiesR" +
            "esponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/deleteAllOrphanEntiti" +
            "es/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="return")]
        deleteAllOrphanEntitiesResponse deleteAllOrphanEntities(deleteAllOrphanEntities request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/deleteAllOrphanEntitiesRequ" +
            "est", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/deleteAllOrphanEntitiesR" +
            "esponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.deleteAllOrphanEntitiesResponse> deleteAllOrphanEntitiesAsync(deleteAllOrphanEntities request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/setAuthorizationTypeForAut" +
            "horizationRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/setAuthoriz" +
            "ationTypeForAuthorizationResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/setAuthorizationTyp" +
            "eForAuthorization/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        setAuthorizationTypeForAuthorizationResponse setAuthorizationTypeForAuthorization(setAuthorizationTypeForAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/setAuthorizationTypeForAut" +
            "horizationRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/setAuthoriz" +
            "ationTypeForAuthorizationResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.setAuthorizationTypeForAuthorizationResponse> setAuthorizationTypeForAuthorizationAsync(setAuthorizationTypeForAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/setNewScheduleInAuthorizat" +
            "ionRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/setNewScheduleInA" +
            "uthorizationResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/setNewScheduleInAut" +
            "horization/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        setNewScheduleInAuthorizationResponse setNewScheduleInAuthorization(setNewScheduleInAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/setNewScheduleInAuthorizat" +
            "ionRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/setNewScheduleInA" +
            "uthorizationResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.setNewScheduleInAuthorizationResponse> setNewScheduleInAuthorizationAsync(setNewScheduleInAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getEntityIdCountForAccessPo" +
            "intRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getEntityIdCountF" +
            "orAccessPointResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getEntityIdCountFor" +
            "AccessPoint/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="count")]
        getEntityIdCountForAccessPointResponse getEntityIdCountForAccessPoint(getEntityIdCountForAccessPoint request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getEntityIdCountForAccessPo" +
            "intRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getEntityIdCountF" +
            "orAccessPointResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.getEntityIdCountForAccessPointResponse> getEntityIdCountForAccessPointAsync(getEntityIdCountForAccessPoint request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findUsersRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findUsersRespons" +
            "e")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findUsers/Fault/Door" +
            "ServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="users")]
        findUsersResponse findUsers(findUsers request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findUsersRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findUsersRespons" +
            "e")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.findUsersResponse> findUsersAsync(findUsers request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/deviceSpecificCommandReques" +
            "t", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/deviceSpecificCommandRespo" +
            "nse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/deviceSpecificComman" +
            "d/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        deviceSpecificCommandResponse deviceSpecificCommand(deviceSpecificCommand request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/deviceSpecificCommandReques" +
            "t", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/deviceSpecificCommandRespo" +
            "nse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.deviceSpecificCommandResponse> deviceSpecificCommandAsync(deviceSpecificCommand request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/reloadAccessPointProvision" +
            "ingDataRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/reloadAccessPo" +
            "intProvisioningDataResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/reloadAccessPointPro" +
            "visioningData/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        reloadAccessPointProvisioningDataResponse reloadAccessPointProvisioningData(reloadAccessPointProvisioningData request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/reloadAccessPointProvision" +
            "ingDataRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/reloadAccessPo" +
            "intProvisioningDataResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.reloadAccessPointProvisioningDataResponse> reloadAccessPointProvisioningDataAsync(reloadAccessPointProvisioningData request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeUsersFromAuthorizat" +
            "ionRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeUsersFromAu" +
            "thorizationResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeUsersFromAuth" +
            "orization/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        removeUsersFromAuthorizationResponse removeUsersFromAuthorization(removeUsersFromAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeUsersFromAuthorizat" +
            "ionRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeUsersFromAu" +
            "thorizationResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.removeUsersFromAuthorizationResponse> removeUsersFromAuthorizationAsync(removeUsersFromAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayPeriodRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayPerio" +
            "dResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayPeriod/Fault/" +
            "DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        removeDayPeriodResponse removeDayPeriod(removeDayPeriod request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayPeriodRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayPerio" +
            "dResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.removeDayPeriodResponse> removeDayPeriodAsync(removeDayPeriod request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/unlockRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/unlockResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/unlock/Fault/DoorServiceR" +
            "outerException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        unlockResponse unlock(unlock request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/unlockRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/unlockResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.unlockResponse> unlockAsync(unlock request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayExceptionGroupF" +
            "romScheduleRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDay" +
            "ExceptionGroupFromScheduleResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayExceptionG" +
            "roupFromSchedule/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        removeDayExceptionGroupFromScheduleResponse removeDayExceptionGroupFromSchedule(removeDayExceptionGroupFromSchedule request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayExceptionGroupF" +
            "romScheduleRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDay" +
            "ExceptionGroupFromScheduleResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.removeDayExceptionGroupFromScheduleResponse> removeDayExceptionGroupFromScheduleAsync(removeDayExceptionGroupFromSchedule request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDateTimeRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDateTimeR" +
            "esponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDateTime/Fault/D" +
            "oorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="return")]
        getDateTimeResponse getDateTime(getDateTime request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDateTimeRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDateTimeR" +
            "esponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.getDateTimeResponse> getDateTimeAsync(getDateTime request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findEntityIdsForAccessPoin" +
            "tRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findEntityIdsForAcces" +
            "sPointResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findEntityIdsForAcce" +
            "ssPoint/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="entity")]
        findEntityIdsForAccessPointResponse findEntityIdsForAccessPoint(findEntityIdsForAccessPoint request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findEntityIdsForAccessPoin" +
            "tRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findEntityIdsForAcces" +
            "sPointResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.findEntityIdsForAccessPointResponse> findEntityIdsForAccessPointAsync(findEntityIdsForAccessPoint request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getAuthorizationIdsRequest" +
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getAuthorizationIdsRespons" +
            "e")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getAuthorizationIds/" +
            "Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="entity")]
        getAuthorizationIdsResponse getAuthorizationIds(getAuthorizationIds request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getAuthorizationIdsRequest" +
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getAuthorizationIdsRespons" +
            "e")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.getAuthorizationIdsResponse> getAuthorizationIdsAsync(getAuthorizationIds request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayPeriodToScheduleRequ" +
            "est", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayPeriodToScheduleRe" +
            "sponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayPeriodToSchedu" +
            "le/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        addDayPeriodToScheduleResponse addDayPeriodToSchedule(addDayPeriodToSchedule request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayPeriodToScheduleRequ" +
            "est", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayPeriodToScheduleRe" +
            "sponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.addDayPeriodToScheduleResponse> addDayPeriodToScheduleAsync(addDayPeriodToSchedule request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addUsersToAuthorizationRe" +
            "quest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addUsersToAuthorizatio" +
            "nResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addUsersToAuthorizati" +
            "on/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        addUsersToAuthorizationResponse addUsersToAuthorization(addUsersToAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addUsersToAuthorizationRe" +
            "quest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addUsersToAuthorizatio" +
            "nResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.addUsersToAuthorizationResponse> addUsersToAuthorizationAsync(addUsersToAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addAccessPointModeRequest" +
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addAccessPointModeRespons" +
            "e")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addAccessPointMode/" +
            "Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="return")]
        addAccessPointModeResponse addAccessPointMode(addAccessPointMode request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addAccessPointModeRequest" +
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addAccessPointModeRespons" +
            "e")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.addAccessPointModeResponse> addAccessPointModeAsync(addAccessPointMode request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayPeriodRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayPeriod" +
            "Response")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayPeriod/Fault/Do" +
            "orServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="return")]
        addDayPeriodResponse addDayPeriod(addDayPeriod request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayPeriodRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayPeriod" +
            "Response")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.addDayPeriodResponse> addDayPeriodAsync(addDayPeriod request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDayExceptionIdsRequest" +
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDayExceptionIdsRespons" +
            "e")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDayExceptionIds/" +
            "Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="entity")]
        getDayExceptionIdsResponse getDayExceptionIds(getDayExceptionIds request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDayExceptionIdsRequest" +
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDayExceptionIdsRespons" +
            "e")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.getDayExceptionIdsResponse> getDayExceptionIdsAsync(getDayExceptionIds request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptionGroupReques" +
            "t", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptionGroupRespo" +
            "nse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptionGroup" +
            "/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="return")]
        addDayExceptionGroupResponse addDayExceptionGroup(addDayExceptionGroup request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptionGroupReques" +
            "t", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptionGroupRespo" +
            "nse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.addDayExceptionGroupResponse> addDayExceptionGroupAsync(addDayExceptionGroup request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getUserIdsRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getUserIdsR" +
            "esponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getUserIds/Fault/Doo" +
            "rServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="entity")]
        getUserIdsResponse getUserIds(getUserIds request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getUserIdsRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getUserIdsR" +
            "esponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.getUserIdsResponse> getUserIdsAsync(getUserIds request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyDayExceptionRequest" +
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyDayExceptionRespons" +
            "e")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyDayException/" +
            "Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        modifyDayExceptionResponse modifyDayException(modifyDayException request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyDayExceptionRequest" +
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyDayExceptionRespons" +
            "e")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.modifyDayExceptionResponse> modifyDayExceptionAsync(modifyDayException request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/resetRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/resetResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/reset/Fault/DoorServic" +
            "eRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        resetResponse reset(reset request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/resetRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/resetResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.resetResponse> resetAsync(reset request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getScheduleIdsRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getScheduleI" +
            "dsResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getScheduleIds/Fault/" +
            "DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="entity")]
        getScheduleIdsResponse getScheduleIds(getScheduleIds request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getScheduleIdsRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getScheduleI" +
            "dsResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.getScheduleIdsResponse> getScheduleIdsAsync(getScheduleIds request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAllAuthorizationsFro" +
            "mAccessPointRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAll" +
            "AuthorizationsFromAccessPointResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAllAuthorizati" +
            "onsFromAccessPoint/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="return")]
        removeAllAuthorizationsFromAccessPointResponse removeAllAuthorizationsFromAccessPoint(removeAllAuthorizationsFromAccessPoint request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAllAuthorizationsFro" +
            "mAccessPointRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeAll" +
            "AuthorizationsFromAccessPointResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.removeAllAuthorizationsFromAccessPointResponse> removeAllAuthorizationsFromAccessPointAsync(removeAllAuthorizationsFromAccessPoint request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayExceptionFromDay" +
            "ExceptionGroupRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/remove" +
            "DayExceptionFromDayExceptionGroupResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayExceptio" +
            "nFromDayExceptionGroup/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        removeDayExceptionFromDayExceptionGroupResponse removeDayExceptionFromDayExceptionGroup(removeDayExceptionFromDayExceptionGroup request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayExceptionFromDay" +
            "ExceptionGroupRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/remove" +
            "DayExceptionFromDayExceptionGroupResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.removeDayExceptionFromDayExceptionGroupResponse> removeDayExceptionFromDayExceptionGroupAsync(removeDayExceptionFromDayExceptionGroup request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getAccessPointModeIdsReque" +
            "st", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getAccessPointModeIdsResp" +
            "onse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getAccessPointModeIds" +
            "/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="entity")]
        getAccessPointModeIdsResponse getAccessPointModeIds(getAccessPointModeIds request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getAccessPointModeIdsReque" +
            "st", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getAccessPointModeIdsResp" +
            "onse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.getAccessPointModeIdsResponse> getAccessPointModeIdsAsync(getAccessPointModeIds request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addAccessPointsToAuthoriz" +
            "ationRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addAccessPointsT" +
            "oAuthorizationResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addAccessPointsToAut" +
            "horization/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        addAccessPointsToAuthorizationResponse addAccessPointsToAuthorization(addAccessPointsToAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addAccessPointsToAuthoriz" +
            "ationRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addAccessPointsT" +
            "oAuthorizationResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.addAccessPointsToAuthorizationResponse> addAccessPointsToAuthorizationAsync(addAccessPointsToAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyScheduleRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyScheduleR" +
            "esponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifySchedule/Fault/D" +
            "oorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        modifyScheduleResponse modifySchedule(modifySchedule request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyScheduleRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyScheduleR" +
            "esponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.modifyScheduleResponse> modifyScheduleAsync(modifySchedule request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeUserCascadingRequest" +
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeUserCascadingRespon" +
            "se")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeUserCascading/" +
            "Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        removeUserCascadingResponse removeUserCascading(removeUserCascading request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeUserCascadingRequest" +
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeUserCascadingRespon" +
            "se")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.removeUserCascadingResponse> removeUserCascadingAsync(removeUserCascading request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addUserRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addUserResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addUser/Fault/DoorServic" +
            "eRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="return")]
        addUserResponse addUser(addUser request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addUserRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addUserResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.addUserResponse> addUserAsync(addUser request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptionGroupToSche" +
            "duleRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptionG" +
            "roupToScheduleResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptionGrou" +
            "pToSchedule/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        addDayExceptionGroupToScheduleResponse addDayExceptionGroupToSchedule(addDayExceptionGroupToSchedule request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptionGroupToSche" +
            "duleRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptionG" +
            "roupToScheduleResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.addDayExceptionGroupToScheduleResponse> addDayExceptionGroupToScheduleAsync(addDayExceptionGroupToSchedule request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/clearAllRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/clearAllResponse" +
            "")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        clearAllResponse clearAll(clearAll request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/clearAllRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/clearAllResponse" +
            "")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.clearAllResponse> clearAllAsync(clearAll request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addScheduleRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addScheduleRe" +
            "sponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addSchedule/Fault/Door" +
            "ServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="return")]
        addScheduleResponse addSchedule(addSchedule request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addScheduleRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addScheduleRe" +
            "sponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.addScheduleResponse> addScheduleAsync(addSchedule request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDayExceptionGroupIdsRe" +
            "quest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDayExceptionGroupIds" +
            "Response")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDayExceptionGrou" +
            "pIds/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="entity")]
        getDayExceptionGroupIdsResponse getDayExceptionGroupIds(getDayExceptionGroupIds request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDayExceptionGroupIdsRe" +
            "quest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDayExceptionGroupIds" +
            "Response")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.getDayExceptionGroupIdsResponse> getDayExceptionGroupIdsAsync(getDayExceptionGroupIds request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayExceptionGroupRe" +
            "quest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayExceptionGrou" +
            "pResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayExceptionG" +
            "roup/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        removeDayExceptionGroupResponse removeDayExceptionGroup(removeDayExceptionGroup request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayExceptionGroupRe" +
            "quest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeDayExceptionGrou" +
            "pResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.removeDayExceptionGroupResponse> removeDayExceptionGroupAsync(removeDayExceptionGroup request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyUserRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyUserRe" +
            "sponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyUser/Fault/Door" +
            "ServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        modifyUserResponse modifyUser(modifyUser request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyUserRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyUserRe" +
            "sponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.modifyUserResponse> modifyUserAsync(modifyUser request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptionRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExcep" +
            "tionResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayException/Fault/D" +
            "oorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="return")]
        addDayExceptionResponse addDayException(addDayException request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExceptionRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addDayExcep" +
            "tionResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.addDayExceptionResponse> addDayExceptionAsync(addDayException request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeUserRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeUserRe" +
            "sponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeUser/Fault/Door" +
            "ServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        removeUserResponse removeUser(removeUser request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeUserRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/removeUserRe" +
            "sponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.removeUserResponse> removeUserAsync(removeUser request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/uploadBulkProvisioningData" +
            "FileRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/uploadBulkProvis" +
            "ioningDataFileResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/uploadBulkProvision" +
            "ingDataFile/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="return")]
        uploadBulkProvisioningDataFileResponse uploadBulkProvisioningDataFile(uploadBulkProvisioningDataFile request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/uploadBulkProvisioningData" +
            "FileRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/uploadBulkProvis" +
            "ioningDataFileResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.uploadBulkProvisioningDataFileResponse> uploadBulkProvisioningDataFileAsync(uploadBulkProvisioningDataFile request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyAuthorizationReques" +
            "t", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyAuthorizationRespons" +
            "e")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyAuthorizatio" +
            "n/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        modifyAuthorizationResponse modifyAuthorization(modifyAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyAuthorizationReques" +
            "t", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/modifyAuthorizationRespons" +
            "e")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.modifyAuthorizationResponse> modifyAuthorizationAsync(modifyAuthorization request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findDayExceptionsRequest" +
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findDayExceptionsRespons" +
            "e")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findDayExceptions/" +
            "Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="dayExceptions")]
        findDayExceptionsResponse findDayExceptions(findDayExceptions request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findDayExceptionsRequest" +
            "", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/findDayExceptionsRespons" +
            "e")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.findDayExceptionsResponse> findDayExceptionsAsync(findDayExceptions request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/lockRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/lockResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/lock/Fault/DoorServiceR" +
            "outerException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        lockResponse @lock(@lock request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/lockRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/lockResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.lockResponse> lockAsync(@lock request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addOrUpdateCardholderRequ" +
            "est", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addOrUpdateCardholderRes" +
            "ponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addOrUpdateCardholder" +
            "/Fault/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        addOrUpdateCardholderResponse addOrUpdateCardholder(addOrUpdateCardholder request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addOrUpdateCardholderRequ" +
            "est", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/addOrUpdateCardholderRes" +
            "ponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.addOrUpdateCardholderResponse> addOrUpdateCardholderAsync(addOrUpdateCardholder request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDayPeriodIdsRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDayPe" +
            "riodIdsResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(DoorServiceRouterException), Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDayPeriodIds/Fau" +
            "lt/DoorServiceRouterException", Name="DoorServiceRouterException")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(Entity))]
        [return: System.ServiceModel.MessageParameterAttribute(Name="entity")]
        getDayPeriodIdsResponse getDayPeriodIds(getDayPeriodIds request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDayPeriodIdsRequest", ReplyAction="http://xml.assaabloy.com/dsr/2.0/AccessControlInterface/getDayPe" +
            "riodIdsResponse")]
        System.Threading.Tasks.Task<DalleMex.AssaAbloyAccessControlInterface8.getDayPeriodIdsResponse> getDayPeriodIdsAsync(getDayPeriodIds request);
    }
}
