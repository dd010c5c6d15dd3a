#pragma warning disable 1591

namespace DalleMex.AxisIOService {
    using System.Xml.Serialization;
    using System;
    using System.Xml;
    using System.ServiceModel;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.axis.com/vapix/ws/AxisIo", ConfigurationName="AxisIOService.AxisIoPort")]
    public interface AxisIoPort {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/AxisIo/GetIoAssignmentList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="IoAssignment")]
        GetIoAssignmentListResponse GetIoAssignmentList(GetIoAssignmentListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/AxisIo/GetIoAssignmentList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetIoAssignmentListResponse> GetIoAssignmentListAsync(GetIoAssignmentListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/AxisIo/GetIoUserInfoList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="IoUserInfo")]
        GetIoUserInfoListResponse GetIoUserInfoList(GetIoUserInfoListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/AxisIo/GetIoUserInfoList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetIoUserInfoListResponse> GetIoUserInfoListAsync(GetIoUserInfoListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/AxisIo/GetIoInfoList", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="IoInfo")]
        GetIoInfoListResponse GetIoInfoList(GetIoInfoListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/AxisIo/GetIoInfoList", ReplyAction="*")]
        System.Threading.Tasks.Task<GetIoInfoListResponse> GetIoInfoListAsync(GetIoInfoListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/AxisIo/SetIoAssignment", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [return: System.ServiceModel.MessageParameterAttribute(Name="IoAssignmentError")]
        SetIoAssignmentResponse SetIoAssignment(SetIoAssignmentRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.axis.com/vapix/ws/AxisIo/SetIoAssignment", ReplyAction="*")]
        System.Threading.Tasks.Task<SetIoAssignmentResponse> SetIoAssignmentAsync(SetIoAssignmentRequest request);
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.axis.com/vapix/ws/AxisIo")]
    public enum IoAssignmentErrorCode {
        
        /// <remarks/>
        Other,
        
        /// <remarks/>
        Unknown,
        
        /// <remarks/>
        IoDoesNotExist,
        
        /// <remarks/>
        IoUserServiceDoesNotExist,
        
        /// <remarks/>
        IoUserTokenDoesNotExist,
        
        /// <remarks/>
        IoUserUsageDoesNotExist,
        
        /// <remarks/>
        MultipleIoNotAllowed,
        
        /// <remarks/>
        ModeAlreadyAssignedInRequest,
        
        /// <remarks/>
        ModeNotAllowedForIo,
        
        /// <remarks/>
        ModeNotAllowedForIoUser,
        
        /// <remarks/>
        DuplicateIoAssignment,
    }
}

#pragma warning restore 1591
