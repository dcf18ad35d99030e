/*
 * Runs an ordered chain of self-checks against SerialController. A fake port subclass feeds bytes
 * straight into the controller's non-public receive handler, and RuningLog renders into a
 * RichTextBox whose text the checks read. All checks share one FakeSerial and one log, so each
 * step inherits the view encoding, log contents and special receive flag left by the step before.
 * The first failed Check throws, Main prints the exception type and message and sets exit code 1,
 * and the finally block always disposes the receive timer and port and detaches the log.
 */
using System;
using System.Text;
using System.Windows.Forms;
using _485_BurningTool;

internal class ReceiveAuditChecks
{
    /// <summary>
    /// Throwing rather than counting failures means Run stops at the first failed assertion, and no
    /// later check runs.
    /// </summary>
    static void Check(bool b, string s) { if(!b) throw new Exception(s); Console.WriteLine("PASS " + s); }
    [STAThread] static void Main() { try { Run(); } catch(Exception ex) { Console.WriteLine(ex.GetType().FullName + ": " + ex.Message); Environment.ExitCode=1; } }
    static void Run()
    {
        // The control is created before RuningLog attaches to it, and view 1 with UTF-8 stays
        // selected until the GB2312 checks switch it.
        using(RichTextBox rt=new RichTextBox()){ rt.CreateControl(); RuningLog.Attach(rt); RuningLog.SetView(1,"utf-8");
        FakeSerial s=new FakeSerial(rt);
        try{
            Check(s.SetTransmitterParameter("COM1",512000) && s.OpenTransmitter(), "initial open succeeds in simulated transport");
            s.Feed(Encoding.UTF8.GetBytes("first open\r\n")); RuningLog.Flush(); Check(rt.Text.Contains("first open"), "idle DataReceived reaches serial-text renderer");
            // After closing, isread is expected to be set, and the reopen check below expects it
            // cleared again.
            s.CloseTransmitter(); Check(s.isread, "close pauses receive callback");
            Check(s.SetTransmitterParameter("COM1",512000) && s.OpenTransmitter(), "reopen succeeds in simulated transport");
            s.Feed(Encoding.UTF8.GetBytes("reconnected\r\n")); RuningLog.Flush(); Check(!s.isread && rt.Text.Contains("reconnected"), "reopen resumes receive callback and text rendering");
            // Each cycle closes, reopens and feeds once, but only the last cycle's text is checked
            // afterwards.
            for(int i=0;i<4;i++){ s.CloseTransmitter(); s.SetTransmitterParameter("COM1",512000); s.OpenTransmitter(); s.Feed(Encoding.UTF8.GetBytes("cycle"+i+"\r\n")); }
            RuningLog.Flush(); Check(rt.Text.Contains("cycle3"), "repeated close and reopen keeps receiving");

            RuningLog.Clear();
            // The three-byte UTF-8 sequence of the first character is split across three handler
            // calls: byte 0, then byte 1, then everything from offset 2.
            byte[] utf8=Encoding.UTF8.GetBytes("设备状态正常\r\n"); s.Feed(new byte[]{utf8[0]}); s.Feed(new byte[]{utf8[1]}); s.Feed(Sub(utf8,2)); RuningLog.Flush();
            Check(rt.Text.Contains("设备状态正常"), "actual receive callback preserves split UTF8 Chinese");
            RuningLog.SetView(1,"gb2312"); RuningLog.Clear(); byte[] gb=Encoding.GetEncoding("gb2312").GetBytes("串口调试信息\r\n");
            // GB2312 uses two bytes for each of these characters, so feeding one byte per call
            // splits every character.
            foreach(byte b in gb) s.Feed(new byte[]{b}); RuningLog.Flush(); Check(rt.Text.Contains("串口调试信息"), "actual receive callback preserves byte-wise GB2312 Chinese");
            string cjk=rt.Text; RuningLog.SetDisplayTheme(true); RuningLog.SetDisplayTheme(false); Check(rt.Text==cjk, "theme changes preserve data from receive callback");
            RuningLog.SetView(2,"gb2312"); Check(rt.Text.Contains("RX:"), "raw HEX view can recover received bytes");
            RuningLog.SetView(1,"gb2312"); Check(rt.Text==cjk, "text view restores previously received serial data");

            // 在这种实际模式下，此文本必须仍能输出到串口调试显示。
            s.m_SpecialReceiveFlag=192;
            s.Feed(Encoding.GetEncoding("gb2312").GetBytes("搜索期间文本\r\n")); RuningLog.Flush();
            Check(rt.Text.Contains("搜索期间文本"), "search receive branch retains serial display copy");

            s.m_SpecialReceiveFlag=-1;
            // The flag goes to -1 and the buffer is cleared before 192 is set again, so the count
            // check starts from an empty buffer.
            s.recvBufferli.Clear(); s.m_SpecialReceiveFlag=192;
            // This feeds 20 chunks of 1024 bytes, 20480 in all, with no command queued.
            for(int i=0;i<20;i++) s.Feed(Encoding.ASCII.GetBytes(new string('x',1024)));
            Check(s.recvBufferli.Count==0, "search mode without a pending command does not accumulate debug text in protocol buffer");
            s.m_SpecialReceiveFlag=-1;
            Cmdconfig cfg=new Cmdconfig(new int[] { 195,1,3,1500,1500 });
            // The queued command is the one the acknowledgement below must be matched against.
            cfg.Protocol=new SerialPort_PELRETIA_Bootloader(); cfg.CmdSendData=new byte[]{0xFE,0x01,0x1A,0x01,0x08,0x00,0x00,0xC3}; cfg.CmdSendTime=DateTime.Now; s.m_ReceiveQueue.Add(cfg);
            // The checksum byte is computed with ack[6] and ack[8] at zero: 1+1+26+254+9+195 = 486
            // = 0x1E6, so 0xE6 gives 0xFF-0xE6 = 0x19 in ack[6].
            byte[] ack=new byte[]{0x01,0x01,0x1A,0xFE,0x09,0x00,0x00,0xC3,0}; int sum=0; foreach(byte b in ack) sum+=b; ack[6]=(byte)(0xFF-(sum&0xFF));
            // The first four bytes arrive alone, and the remaining five arrive in a second call.
            s.Feed(new byte[]{ack[0],ack[1],ack[2],ack[3]}); Check(!cfg.CmdReceiveStatus, "receive callback waits for fragmented ACK"); s.Feed(Sub(ack,4));
            Check(cfg.CmdReceiveStatus, "receive callback still matches complete protocol ACK"); RuningLog.Flush();
            // The queue is emptied so the matched command cannot affect the recovery checks.
            s.m_ReceiveQueue.Clear();

            // 重新打开失败必须返回 false，并且后续成功打开后可继续接收。
            s.FailOpen=true; s.CloseTransmitter(); Check(!s.SetTransmitterParameter("COM1",512000), "simulated port-open failure is returned");
            Check(!s.IsTransmitter() && !s.GetTransmitterStatus(), "failed open is not treated as a usable transmitter");
            s.FailOpen=false; Check(s.OpenTransmitter(), "open retries after a failed attempt");
            s.Feed(Encoding.GetEncoding("gb2312").GetBytes("失败后恢复\r\n")); RuningLog.Flush();
            Check(rt.Text.Contains("失败后恢复"), "receive recovers after failed open");
        }
        finally{ s.DisposeForTest(); RuningLog.Detach(); }
        }
    }
    /// <summary>
    /// Copies from offset to the end; an offset equal to the length yields an empty array.
    /// </summary>
    static byte[] Sub(byte[] b,int offset){byte[] r=new byte[b.Length-offset];Array.Copy(b,offset,r,0,r.Length);return r;}
    sealed class FakeSerial:SerialController
    {
        /// <summary>
        /// Fed bytes wait in this queue until the handler drains them through AvailableBytes and
        /// ReadSerialChunk.
        /// </summary>
        bool opened; public bool FailOpen; readonly System.Collections.Generic.Queue<byte> bytes=new System.Collections.Generic.Queue<byte>();
        public FakeSerial(Control c):base(c){}
        // 收发调试只替换串口原语；解析、反转义、线程和显示代码仍执行
        // 实际成员，而不是覆盖接收处理成员本身。
        protected override void OpenPortCore(System.IO.Ports.SerialPort p){ if(FailOpen) throw new System.IO.IOException("simulated busy port"); opened=true; }
        protected override void ClosePortCore(System.IO.Ports.SerialPort p){ opened=false; }
        /// <summary>
        /// The port counts as open only when the port object is non-null and the fake open
        /// succeeded.
        /// </summary>
        protected override bool PortIsOpen(System.IO.Ports.SerialPort p){return p!=null&&opened;}
        protected override int AvailableBytes(System.IO.Ports.SerialPort p){return bytes.Count;}
        /// <summary>
        /// Dequeues min(available, 8192) bytes, so a 1024-byte feed is read in a single chunk.
        /// </summary>
        protected override byte[] ReadSerialChunk(System.IO.Ports.SerialPort p,int available){int length=Math.Min(available,8192);byte[] b=new byte[length];for(int i=0;i<length;i++)b[i]=bytes.Dequeue();return b;}
        public void Feed(byte[] data){foreach(byte b in data)bytes.Enqueue(b);
            System.Reflection.MethodInfo m=typeof(SerialController).GetMethod("DataReceivedHandler",System.Reflection.BindingFlags.Instance|System.Reflection.BindingFlags.NonPublic);
            // The handler is invoked synchronously with null event args, so receive processing
            // finishes before Feed returns.
            m.Invoke(this,new object[]{m_Serial,null});}
        /// <summary>
        /// The timer field is fetched by reflection because it is not accessible to the subclass.
        /// </summary>
        public void DisposeForTest(){ System.Reflection.FieldInfo f=typeof(SerialController).GetField("m_NormalReceiveTimer",System.Reflection.BindingFlags.Instance|System.Reflection.BindingFlags.NonPublic); ((System.Threading.Timer)f.GetValue(this)).Dispose(); if(m_Serial!=null)m_Serial.Dispose(); }
    }
}
