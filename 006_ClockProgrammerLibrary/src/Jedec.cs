/*
 * Parses and builds JEDEC-style fuse files that carry two checks. The first is a 16-bit fuse
 * checksum (JedCRC) over the 0/1 fuse text. The second is an eight-hex-digit configuration
 * checksum (Checksum) over the file text from the first "# s" line to the end. AnalyzeJedec reads
 * a file, gathers the device name, the '# f' lines and the fuse bits, and verifies both checksums;
 * only then does it store results in the fields that the get methods return. AssembleJedecInHash
 * goes the other way: it fills a template from a Hashtable, appends the 'C' line, then hashes and
 * inserts the configuration checksum. The remaining methods convert between bit strings, bool
 * arrays, bytes and hex text.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace ClockProgrammerLibrary
{
    class Jedec
    {
        /// <summary>
        /// CypressChecksum holds the value read from the '# &lt;' line and CalCypressChecksum the
        /// one computed by Checksum; after a successful AnalyzeJedec they are equal, because any
        /// mismatch returns false first.
        /// </summary>
        private string CypressChecksum;
        private string CalCypressChecksum;
        /// <summary>
        /// UnivChecksum holds the four hex digits read from the 'C' line and CalUnivChecksum the
        /// JedCRC result for the fuse data.
        /// </summary>
        private string UnivChecksum;
        private string CalUnivChecksum;
        /// <summary>
        /// Device, Data and Extra stay null until AnalyzeJedec succeeds; a failed call leaves
        /// earlier values in place.
        /// </summary>
        private string Device;
        private string Data;
        private string Extra;

        public Jedec()
        {
        }

        /// <summary>
        /// Packs the fuse characters into bytes least significant bit first and sums the bytes.
        /// Only '0' and '1' advance the bit position, and any other character is skipped without
        /// moving it. Example: "10000000" gives 1, "00000001" gives 128, and in "000000001" the
        /// position wraps after eight bits, so the ninth '1' adds 1.
        /// </summary>
        public static string JedCRC(string array)
        {
        	string code = "";
            int offset = 0;
            int sum = 0;
            
            while(array.Length != 0)
            {
            	if(array[0] == '1')
          	    {
                	sum += 1 << offset;
                    ++offset;
        	    }
        	    if(array[0] == '0')
        	    {
        		    ++offset;
        	    }
        	    if(offset > 7)
        	    {
        		    offset = 0;
        	    }
        	    
        	    // Each pass drops the character just examined, so the loop ends when the string is
        	    // empty; an empty input returns "0000".
        	    array = array.Remove(0, 1);
            }
            
            // The fuse checksum is the sum taken modulo 65536, four hex digits as on the 'C' line.
            code = (sum & 0xFFFF).ToString("X4");

            return  code;        
        }

        /// <summary>
        /// Feeds every character through a 21-slot ushort shift register. Slot 0 takes the
        /// character and slots 3, 6, ..., 18 take the preceding slot, each plus the value fed back
        /// from slot 20; then every slot moves one place up. The ushort casts make additions wrap
        /// at 65536. The result is slots 15 and 10 as four hex digits each, so it is always eight
        /// characters.
        /// </summary>
        public static string Checksum(string Content)
        {
            const int BitOfSequens = 21;
            ushort[] listReg = new ushort[BitOfSequens];
            for (int i = 0; i < BitOfSequens; i++)
                listReg[i] = 0;

            ushort newBit = 0;

            for (int i = 0; i < Content.Length; i++)
            {
                // Slot 0 is overwritten, not accumulated, because its previous value was already
                // moved into slot 1 by the last shift.
                listReg[0] =  (ushort)(Content[i] + newBit);
                listReg[3] = (ushort)(listReg[2] + newBit);
                listReg[6] = (ushort)(listReg[5] + newBit);
                listReg[9] = (ushort)(listReg[8] + newBit);
                listReg[12] = (ushort)(listReg[11] + newBit);
                listReg[15] = (ushort)(listReg[14] + newBit);
                listReg[18] = (ushort)(listReg[17] + newBit);

                // The feedback is read before the shift. Example: for the text "A" alone, slot 0
                // becomes 65, the feedback is 0, and the shift moves 65 into slot 1; slots 15 and
                // 10 stay zero, giving "00000000".
                newBit = listReg[BitOfSequens - 1];

                for (int counterReg = BitOfSequens - 1; counterReg > 0; counterReg--)
                {
                    listReg[counterReg] = listReg[counterReg - 1];
                }
            }            
            
            return listReg[15].ToString("X4") + listReg[10].ToString("X4");
            }

        /// <summary>
        /// Writes two uppercase hex digits per byte, e.g. {0x0A, 0xBC} gives "0ABC"; null or empty
        /// input yields "".
        /// </summary>
        public string BytesToString(byte[] bytes)
        {
            StringBuilder sb = new StringBuilder();

            if (bytes != null && bytes.Length > 0)
            {
                for (int i = 0; i < bytes.Length; i++)
                {
                    sb.Append(bytes[i].ToString("X2"));
                }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Null and empty strings both count as valid; the first character other than '0' or '1'
        /// makes the result false.
        /// </summary>
        public bool ValidBitString(string data)
        {
            bool isValid = true;

            if (data != null)
            {
                for (int i = 0; i < data.Length; i++)
                {
                    if (data[i] != '0' && data[i] != '1')
                    {
                        isValid = false;
                        break;                        
                    }                                       
                }
            }

            return isValid;
        }

        /// <summary>
        /// Reads two hex digits per byte from the left, and an odd length gets a leading '0', so
        /// "ABC" becomes {0x0A, 0xBC}. Null or empty input returns null, and non-hex characters
        /// make Convert.ToByte throw.
        /// </summary>
        public byte[] StringToBytes(string data)
        {
            byte[] byteArray = null;
            int byteCount = 0;

            if (data != null && data.Length > 0)
            {
                if (data.Length % 2 != 0)
                {
                    data = "0" + data;
                }

                byteCount = data.Length / 2;
                byteArray = new byte[byteCount];

                string str;

                for (int i = 0; i < byteCount; i++)
                {
                    str = data.Substring(i * 2, 2);
                    byteArray[i] = Convert.ToByte(str, 16);
                }

            }

            return byteArray;
        }

        /// <summary>
        /// Produces one bool per character in the same order, true for '1'; any other character
        /// makes it throw ApplicationException.
        /// </summary>
        public bool[] StringToBits(string data)
        {
            bool[] bitArray;
            
            if (ValidBitString(data))
            {
                bitArray = new bool[data.Length];

                for (int i = 0; i < data.Length; i++)
                {
                    if (data[i] == '1')
                        bitArray[i] = true;
                    else
                        bitArray[i] = false;
                }
            }
            else
            {
                throw new System.ApplicationException("Invalid binary number: " + data);
            }

            return bitArray;
        }

        /// <summary>
        /// Bits come out most significant first within each byte, e.g. {0xA0} gives
        /// 1,0,1,0,0,0,0,0; a zero-length array throws ApplicationException.
        /// </summary>
        public bool[] BytesToBits(byte[] byteArray)
        {
            if (byteArray.Length > 0)
                return createArray(byteArray);
            else
                throw new System.ApplicationException("Can't convert to bits a zero length array of bytes");
        }

        /// <summary>
        /// Gets a bit-array representation of the bytes in the array starting at [startIdx].
        /// </summary>
        /// <param name="byteArray"></param>
        /// <param name="startIdx"></param>
        /// <returns></returns>
        public bool[] BytesToBits(byte[] byteArray, int startIdx)
        {
            if (byteArray.Length > 0)
                return createArray(byteArray, startIdx);
            else
                throw new System.ApplicationException("Can't convert to bits a zero length array of bytes");
        }
 
        private bool[] createArray(byte[] byteArray)
        {
            byte byteValue, bitMask;
            bool[] bitValue = new bool[byteArray.Length * 8];
            int i = 0;

            for (int y = 0; y < byteArray.Length; y++)
            {
                byteValue = byteArray[y];
                bitMask = 0x80;
                for (int x = 7; x >= 0; x--)
                {
                    if ((byteValue & bitMask) > 0)
                        bitValue[i] = true;
                    else
                        bitValue[i] = false;

                    i++;

                    bitMask >>= 1;
                }
            }

            return bitValue;
        }

        /// <summary>
        /// The result keeps length byteArray.Length * 8 even when startIdx skips bytes. With three
        /// bytes and startIdx 1, the first 16 entries hold bytes 1 and 2 and the last 8 stay false.
        /// </summary>
        private bool[] createArray(byte[] byteArray, int startIdx)
        {
            byte byteValue, bitMask;
            bool[] bitValue = new bool[byteArray.Length * 8];
            int i = 0;

            for (int y = startIdx; y < byteArray.Length; y++)
            {
                byteValue = byteArray[y];
                bitMask = 0x80;
                for (int x = 7; x >= 0; x--)
                {
                    if ((byteValue & bitMask) > 0)
                        bitValue[i] = true;
                    else
                        bitValue[i] = false;

                    i++;

                    bitMask >>= 1;
                }
            }

            return bitValue;
        }

        /// <summary>
        /// Converts the specified bit array into a byte array, the fmt for displaying ex:100b = 4, where b = 2^0
        /// </summary>
        /// <param name="_bitArray"></param>
        /// <returns></returns>
        public byte[] BitsToBytes(bool[] _bitArray)
        {
            byte[] byteArray = null;
            if (_bitArray != null)
            {
                byte resultByte = 0;
                // Rounds up to whole bytes, so 9 bits need 2 bytes. An empty array still gives
                // size 1, because -1 / 8 truncates to 0, so the method returns a single zero byte.
                int byteArraySize = ((_bitArray.Length - 1) / 8) + 1;
                byteArray = new byte[byteArraySize];
                int i = 0, j = 0;

                // Walking from the last bit, each bit enters at the top of resultByte and is
                // shifted down, so after eight steps the last bit sits in bit 0. The first
                // completed byte is therefore the lowest-order one.
                for (int x = _bitArray.Length - 1; x >= 0; x--)
                {
                    //shift to right
                    resultByte >>= 1;

                    if (_bitArray[x])
                        resultByte |= 0x80; //10000000 | resultByte 

                    i++;

                    if ((i % 8) == 0)
                    {
                        byteArray[j] = resultByte;
                        resultByte = 0;
                        j++;
                    }
                }

                //rest bit moving to right side
                if ((i % 8) != 0)
                {
                    // A partial final group holds only i % 8 bits at the top, and shifting by the
                    // remainder aligns them to bit 0. Trace for "100": after three bits the byte
                    // is 0x80, and shifting right by 5 gives 4.
                    resultByte >>= (8 - (i % 8));
                }

                if (j < byteArraySize)
                    byteArray[j] = resultByte;

                // Bytes were filled lowest order first, so reversing gives big-endian order;
                // "100000001" becomes {0x01, 0x01}.
                Array.Reverse(byteArray);
            }

            return byteArray;
        }

        /// <summary>
        /// Inverse of StringToBits: '1' for true and '0' for false; an empty array gives "".
        /// </summary>
        public string BitsToString(bool[] _bitArray)
        {
            StringBuilder sb = new StringBuilder();
            
            if (_bitArray.Length > 0)
            {
                for (int i = 0; i < _bitArray.Length; i++)
                {
                    if (_bitArray[i])
                        sb.Append('1');
                    else
                        sb.Append('0');
                }
            }

            return sb.ToString();
        }
        public string getData()
        {
            return Data;
        }
        /// <summary>
        /// Returns the checksum read from the 'C' line, not the computed one.
        /// </summary>
        public string getChecksum()
        {
            return UnivChecksum;
        }
        public string getCypressChecksum()
        {
            return CypressChecksum;
        }
        public string getDevice()
		{
			return Device;
		}
        public string getExtra()
        {
            return Extra;
        }

        /// <summary>
        /// Returns true only when fuse data was found and both checksums match; each failure
        /// returns false without touching the fields. Exceptions from reading the file pass through
        /// to the caller.
        /// </summary>
        public bool AnalyzeJedec(string FileName)
        {
            bool dataFlag = false;
            string ReadyData = null;
            // These locals shadow the fields of the same name, which is why the final assignments
            // use this.
            string Device = "";
            string ConfigChecksumStr = "";
            string UnivChecksumStr = "";
            string Extra = "";
            
            //jed file
            string JedecContent = System.IO.File.ReadAllText(FileName);
            
            string[] JedecContentLines = System.IO.File.ReadAllLines(FileName);

            // Both markers must appear somewhere in the text before any line is examined.
            if(JedecContent.IndexOf("# s") == -1 || JedecContent.IndexOf("# <") == -1)
            {
            	return false;
            }
                        
            foreach (string line in JedecContentLines)
            {
                if (line.Length == 0)
                continue;

                if (line[0] == '#')
                {
                    // Splits on single spaces, so in "# < Checksum: 1234ABCD" the value is the
                    // fourth token; doubled spaces would shift the tokens.
                    if (line[2] == '<')
                    {
                        string[] sepLine = line.Split(new char[] { ' ' });
                        ConfigChecksumStr = sepLine[3];
                        continue;
                    }
                    if (line[2] == 's')
                    {
                        string[] sepLine = line.Split(new char[] { ' ' });
                        // In a line such as "# s NAME", the device name is the third
                        // space-separated token.
                        Device = sepLine[2];
                        continue;
                       
                    }
                    if (line[2] == 'f')
                    {
                        // Drops the first four characters, e.g. "# f ", and keeps the rest of the
                        // line followed by CRLF.
                        string linetocopy = line.Substring(4) + "\r\n";
						Extra += linetocopy;
						continue;
                    }
                }

                // An 'L' line only opens a fuse block; its address and any digits on that same
                // line are not read.
                if (line[0] == 'L')
                {
                    dataFlag = true;
                    continue;
                }

                // Lines starting with '0' or '1' are kept only inside a block, and a trailing '*'
                // closes the block and is stripped. Several L blocks are joined in file order.
                // Characters other than '0' and '1' pass JedCRC but make StringToBits throw at the
                // Data assignment.
                if ((line[0] == '0' || line[0] == '1') && dataFlag)
                {
                    if (line.EndsWith("*"))
                    {
                        dataFlag = false;
                        string tmpStr = line.Substring(0, line.Length - 1);
                        ReadyData += tmpStr;
                    }
                    else
                    {
                        ReadyData += line;
                    }
                    continue;
                }

                //calculate of CRC
                if (line[0] == 'C')
                {
                    // Expects "C" followed by four hex digits; a 'C' line without '*' is ignored,
                    // and a later matching line overwrites an earlier one.
                    if (line.EndsWith("*"))
                    {
                        //jedec crc
                        UnivChecksumStr = line.Substring(1, 4);
                        continue;
                    }
                }

            }//for each

            if (ReadyData == null)
                return false;
            else
            {
                string CalculationResult = JedCRC(ReadyData);

                if (UnivChecksumStr != CalculationResult)
                    return false;
                else
                {
                    // The hashed region starts at the first "# s" and runs to the end of the file,
                    // including the 'C' line and the footer.
                    string ConfigCalculationResult = Checksum(JedecContent.Substring(JedecContent.IndexOf("# s")));

                    if(ConfigChecksumStr != ConfigCalculationResult)
                    return false;
                    
                    this.Device = Device;
                    // Converts the fuse bits to big-endian bytes and then to hex, so the fuse
                    // string "100" is stored as "04".
                    this.Data = BytesToString(this.BitsToBytes(this.StringToBits(ReadyData)));
                    this.CypressChecksum = ConfigChecksumStr;
                    this.UnivChecksum = UnivChecksumStr;
                    this.CalCypressChecksum = ConfigCalculationResult;
                    this.CalUnivChecksum = CalculationResult;
                    this.Extra = Extra;
                    return true;

                }
            }
        }//AnalizeJedec()

 
        /// <summary>
        /// Builds the complete file in jedStr. The 'C' line checksum comes from checksumArray, not
        /// from the table values. The generated text must contain "# s", otherwise IndexOf returns
        /// -1 and Substring throws.
        /// </summary>
        public static void AssembleJedecInHash(string checksumArray, ref string jedStr, Hashtable ht)
        {
            string head = "\x02" + "\r\n";
            string footer = (char)0x0003 + "0000" + "\r\n";

            // A placeholder with no matching key in ht stays in the text literally.
            string temp_text = @"" + head +	
                                "#Config##Comments##QP##QF##G##LConfig#";

            
            jedStr = GenerateJedec(ht, temp_text);

            string CRC = "";
            string ChecksumContent = "";

            // JedCRC ignores characters other than '0' and '1', so the fuse text may be passed
            // with separators.
            CRC = JedCRC(checksumArray);

            jedStr = jedStr + "C";
            jedStr = jedStr + CRC;
            jedStr = jedStr + "*" + "\r\n";

            jedStr = jedStr + footer;
            CRC = "";
            ChecksumContent = "";
            int indexOf_s = jedStr.IndexOf("# s");
            // The hash is taken before the digits are inserted, so AnalyzeJedec reproduces it only
            // when the '# <' line comes before '# s' and the inserted digits fall outside the
            // hashed region.
            ChecksumContent = jedStr.Substring(indexOf_s);
            CRC = Checksum(ChecksumContent);
            int indexOfChecksum = jedStr.IndexOf("# < Checksum: ");
            // 14 is the length of "# < Checksum: ", so the eight digits go right after its final
            // space.
            jedStr = jedStr.Insert(indexOfChecksum + 14, CRC);

        }

        /// <summary>
        /// Replaces each "#key#" with its value. Keys and values must be strings or the casts
        /// throw. Hashtable enumeration order is unspecified, so whether a placeholder inside
        /// another value gets replaced depends on that order.
        /// </summary>
        public static string GenerateJedec(Hashtable param, string template)
        {
            foreach (object key in param.Keys)
            {
                template = template.Replace("#" + (string)key + "#", (string)param[key]);
            }
            return template;
        }//GenerateJedec(Hashtable param, string template)
    }
}
