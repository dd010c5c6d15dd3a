using System;
using System.IO;
using System.Runtime.InteropServices;
using Dorvevia.ScpdNet.Wrapper;
using Xunit;

namespace CSharpTests.DorveviaScpdNetWrapper
{
    public class ScpConfigTests
    {
        static T At<T>(byte[] b, int offset)
        {
            GCHandle h = GCHandle.Alloc(b, GCHandleType.Pinned);
            try { return (T)Marshal.PtrToStructure(h.AddrOfPinnedObject() + offset, typeof(T)); }
            finally { h.Free(); }
        }

        [Fact]
        public void ActionAndSioCommandReachTheLibraryWithTheirFields()
        {
            string record = Path.GetTempFileName();
            Environment.SetEnvironmentVariable("SCPD_NET_RECORD", record);
            var actn = new CC_ACTN();
            actn.hdr.action_type = (short)CC_ACTN_TYPES.CA_UNLOCK;
            actn.unlock = new ca_cmnd { nObject = 3, nCommand = 2, nArg1 = 5, nArg2 = 7 };
            var sio = new CC_SIOCOMMAND();
            sio.hdr.nSioCommand = (short)CC_SIOCOMMAND_TYPE.SIO_COM_OCTL;
            sio.octl = new sioc_octl { nOutput = 4, nTmpCommand = 1, nTmpOnTime = 20, nPrmCommand = 2 };

            var scp = new SCPConfig();
            Assert.True(scp.scpCfgCmndEx(118, actn));
            Assert.True(scp.scpCfgCmndEx(601, sio));

            byte[] got = File.ReadAllBytes(record);
            File.Delete(record);
            Assert.Equal(2 * 1052, got.Length);
            int data = (int)Marshal.OffsetOf(typeof(CFG_CMND), "cfgCmndBuffer");
            Assert.Equal(118, BitConverter.ToInt16(got, 0));
            Assert.Equal(actn.hdr.action_type, At<CC_ACTN_HDR>(got, data).action_type);
            Assert.Equal(actn.unlock, At<ca_cmnd>(got, data + (int)Marshal.OffsetOf(typeof(CC_ACTN_HDR), "arg")));
            Assert.Equal(601, BitConverter.ToInt16(got, 1052));
            Assert.Equal(sio.hdr.nSioCommand, At<CC_SIOCOMMAND_HDR>(got, 1052 + data).nSioCommand);
            Assert.Equal(sio.octl, At<sioc_octl>(got, 1052 + data + (int)Marshal.OffsetOf(typeof(CC_SIOCOMMAND_HDR), "arg")));
        }
    }
}
