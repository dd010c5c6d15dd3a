namespace DalleMex.AxisIOService
{
    using System.Diagnostics;
    using System.ComponentModel;
    using System.Xml.Serialization;
    using System.ServiceModel;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class AxisIoPortClient : System.ServiceModel.ClientBase<AxisIoPort>, AxisIoPort
    {
        public AxisIoPortClient() : 
                base()
        {
        }
        
        public AxisIoPortClient(string endpointConfigurationName) : 
                base(endpointConfigurationName)
        {
        }
        
        public AxisIoPortClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress)
        {
        }
        
        public AxisIoPortClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress)
        {
        }
        
        public AxisIoPortClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress)
        {
        }
        

        [System.ComponentModel.EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        GetIoAssignmentListResponse AxisIoPort.GetIoAssignmentList(GetIoAssignmentListRequest request)
        {
            return base.Channel.GetIoAssignmentList(request);
        }
        
        public IoAssignment[] GetIoAssignmentList()
        {
            GetIoAssignmentListRequest inValue = new GetIoAssignmentListRequest();
            GetIoAssignmentListResponse retVal = ((AxisIoPort)(this)).GetIoAssignmentList(inValue);
            return retVal.IoAssignment;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        GetIoUserInfoListResponse AxisIoPort.GetIoUserInfoList(GetIoUserInfoListRequest request)
        {
            return base.Channel.GetIoUserInfoList(request);
        }
        
        public IoUserInfo[] GetIoUserInfoList()
        {
            GetIoUserInfoListRequest inValue = new GetIoUserInfoListRequest();
            GetIoUserInfoListResponse retVal = ((AxisIoPort)(this)).GetIoUserInfoList(inValue);
            return retVal.IoUserInfo;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        GetIoInfoListResponse AxisIoPort.GetIoInfoList(GetIoInfoListRequest request)
        {
            return base.Channel.GetIoInfoList(request);
        }
        
        public IoInfo[] GetIoInfoList()
        {
            GetIoInfoListRequest inValue = new GetIoInfoListRequest();
            GetIoInfoListResponse retVal = ((AxisIoPort)(this)).GetIoInfoList(inValue);
            return retVal.IoInfo;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        SetIoAssignmentResponse AxisIoPort.SetIoAssignment(SetIoAssignmentRequest request)
        {
            return base.Channel.SetIoAssignment(request);
        }
        
        public IoAssignmentError[] SetIoAssignment(IoAssignment[] IoAssignment)
        {
            SetIoAssignmentRequest inValue = new SetIoAssignmentRequest();
            inValue.IoAssignment = IoAssignment;
            SetIoAssignmentResponse retVal = ((AxisIoPort)(this)).SetIoAssignment(inValue);
            return retVal.IoAssignmentError;
        }

        public System.Threading.Tasks.Task<GetIoAssignmentListResponse> GetIoAssignmentListAsync(GetIoAssignmentListRequest request)
        {
            return base.Channel.GetIoAssignmentListAsync(request);
        }

        public System.Threading.Tasks.Task<GetIoUserInfoListResponse> GetIoUserInfoListAsync(GetIoUserInfoListRequest request)
        {
            return base.Channel.GetIoUserInfoListAsync(request);
        }

        public System.Threading.Tasks.Task<GetIoInfoListResponse> GetIoInfoListAsync(GetIoInfoListRequest request)
        {
            return base.Channel.GetIoInfoListAsync(request);
        }

        public System.Threading.Tasks.Task<SetIoAssignmentResponse> SetIoAssignmentAsync(SetIoAssignmentRequest request)
        {
            return base.Channel.SetIoAssignmentAsync(request);
        }
    }
}
