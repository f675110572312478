''' <summary>
''' The built-in settings that LoadDefaultXML loads. DEVICELIST: key 0 is the default device, the
''' other keys are the device codes read at &amp;HFF0000. Each device section holds its ranges as
''' device addresses in hex, and its block sizes in device addresses.
''' </summary>
Module DefaultSettings
    Public strXML As String

    Public Sub LoadXMLstring()
        strXML = <sections>
                     <section name="PIC24FBOOT">
                         <item key="progmem" value="progmem.txt"/>
                         <item key="eedata" value="eedata.txt"/>
                         <item key="config" value="config.txt"/>
                         <item key="errorlog" value="ERROR.TXT"/>
                         <item key="editor" value="notepad.exe"/>
                         <item key="baudrate" value="38400"/>
                         <item key="commtimeout" value="1000"/>
                         <item key="maxretry" value="3"/>
                         <item key="devicemode" value="0"/>
                         <item key="debug" value="false"/>
                         <item key="userresetvector" value="1400"/>
                         <item key="bootdelay" value="1402"/>
                         <item key="AESEnable" value="false"/>
                         <item key="bootaddrhi" value="13FF"/>
                         <item key="bootaddrlo" value="0200"/>
                         <item key="selectdevwin" value="Auto Detect Device"/>
                     </section>
                     <section name="DEVICELIST">
                         <item key="0" value="RFXtrx"/>
                         <item key="1049" value="RFXlan"/>
                         <item key="1095" value="RFXtrx"/>
                         <item key="1103" value="RFXtrxX"/>
                         <item key="17668" value="RFXmtr"/>
                     </section>
                     <section name="RFXtrx">
                         <item key="pmrangelow" value="1400"/>
                         <item key="pmrangehigh" value="A7FF"/>
                         <item key="eerangelow" value="0"/>
                         <item key="eerangehigh" value="0"/>
                         <item key="cfgrangelow" value="ABFC"/>
                         <item key="cfgrangehigh" value="ABFF"/>
                         <item key="bytesperaddr" value="2"/>
                         <item key="maxpacketsize" value="261"/>
                         <item key="eraseblock" value="1024"/>
                         <item key="readblock" value="128"/>
                         <item key="writeblock" value="128"/>
                         <item key="devicetype" value="2"/>
                     </section>
                     <section name="RFXtrxX">
                         <item key="pmrangelow" value="1400"/>
                         <item key="pmrangehigh" value="A7FF"/>
                         <item key="eerangelow" value="0"/>
                         <item key="eerangehigh" value="0"/>
                         <item key="cfgrangelow" value="ABFC"/>
                         <item key="cfgrangehigh" value="ABFF"/>
                         <item key="bytesperaddr" value="2"/>
                         <item key="maxpacketsize" value="261"/>
                         <item key="eraseblock" value="1024"/>
                         <item key="readblock" value="128"/>
                         <item key="writeblock" value="128"/>
                         <item key="devicetype" value="2"/>
                     </section>
                     <section name="RFXlan">
                         <item key="pmrangelow" value="1400"/>
                         <item key="pmrangehigh" value="A7FF"/>
                         <item key="eerangelow" value="0"/>
                         <item key="eerangehigh" value="0"/>
                         <item key="cfgrangelow" value="ABFC"/>
                         <item key="cfgrangehigh" value="ABFF"/>
                         <item key="bytesperaddr" value="2"/>
                         <item key="maxpacketsize" value="261"/>
                         <item key="eraseblock" value="1024"/>
                         <item key="readblock" value="128"/>
                         <item key="writeblock" value="128"/>
                         <item key="devicetype" value="2"/>
                     </section>
                     <section name="RFXmtr">
                         <item key="pmrangelow" value="1400"/>
                         <item key="pmrangehigh" value="2BFF"/>
                         <item key="eerangelow" value="7FFE00"/>
                         <item key="eerangehigh" value="7FFFFF"/>
                         <item key="cfgrangelow" value="F80000"/>
                         <item key="cfgrangehigh" value="F80010"/>
                         <item key="bytesperaddr" value="2"/>
                         <item key="maxpacketsize" value="261"/>
                         <item key="eraseblock" value="1024"/>
                         <item key="readblock" value="128"/>
                         <item key="writeblock" value="128"/>
                         <item key="devicetype" value="1"/>
                     </section>
                 </sections>.ToString()
    End Sub
End Module
