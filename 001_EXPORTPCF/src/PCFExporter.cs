/*
 * Exports Revit piping to PCF text, either by building the file itself from MEP pipes, fittings
 * and accessories, or by handing fabrication parts to FabricationUtils.ExportToPCF. Both export
 * entry points first pick the product from marker files near the add-in assembly and check a
 * license with a server over a comma-separated TCP or UDP request protocol, releasing it on their
 * exit paths. For MEP systems the writer walks the chosen elements, classifies each fitting by
 * connector count and name keywords into the shared type and skey fields, and converts Revit
 * internal feet to millimetres or inches. It also numbers materials in a growing table that is
 * written at the end of the file. Units, port settings, parameter names and the material table all
 * live in instance fields that earlier calls set for later ones.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;

namespace EXPORTPCF
{
    /// <summary>
    /// One instance serves one export run: InitProduct and the dialogs fill the fields, the
    /// component writers read them, and ReleaseLicense closes the run.
    /// </summary>
    public class PCFExporter
    {
        /// <summary>
        /// _uiDoc supplies the picking UI and _doc resolves picked references and feeds the element
        /// collectors in both export methods.
        /// </summary>
        UIApplication _uiApp;
        UIDocument _uiDoc;
        Document _doc;

        public PCFExporter(UIApplication uiApp, UIDocument uiDoc, Document doc)
        {
            _uiApp = uiApp;
            _uiDoc = uiDoc;
            _doc = doc;
        }


        /// <summary>
        /// Request codes sent as the first comma-separated field of each license-server message, as
        /// in "0,&lt;product&gt;,&lt;user name&gt;"; StartClient then appends ",&lt;EOF&gt;" before
        /// sending.
        /// </summary>
        public const int TERM = -1;
        public const int RELEASE_LICENSE = 0;
        public const int CHECK_CONNECTION = 10;
        public const int CHECK_PRODUCT = 20;
        public const int GENERATE_PRODUCTKEY = 30;
        public const int INSTALL_LICENSE = 40;
        public const int CHECK_LICENSE = 50;
        public const int GETLICENSE_INFO = 60;
        public const int RENEW_LICENSE = 70;
        public const int CHECK_BORROWED = 1000;
        public const int BORROW_LICENSE = 2000;
        public const int REGISTER_BORROW = 3000;
        public const int RETURN_BORROW = 4000;

        /// <summary>
        /// pcode and product are set together by InitProduct and then passed to validateLicense,
        /// CheckLicense and ReleaseLicense; the long constants below are the values InitProduct
        /// assigns to pcode.
        /// </summary>
        public long pcode;
        public string product;
        public const long CHECKSTRESSNUKEPCF = 3103;
        public const long CHECKSTRESSIIPCF = 3053;
        public const long CAEPIPE3DPCF = 2002;
        public const long CAEPIPE3DH = 2003;
        public const long CAEPIPE3D = 2002;
        public const long AUTOPLANT2KP = 1005;
        public const long CATIA2KP = 1006;
        public const long PCF2KP = 1007;

        /// <summary>
        /// type and skey hold the classification of the fitting being written; GetFittingType sets
        /// them and GetPointsData reads them, so classification must run right before that
        /// fitting's points are written.
        /// </summary>
        public string type = "unknown";
        public string skey = "XXXX";
        /// <summary>
        /// WEIGHT, OPER_TEMP and OPER_PRES hold Revit parameter names, not values:
        /// InitProduct(false) sets default names, ReadConfigIni may replace them, and
        /// LookupParameter uses them on fittings and piping systems.
        /// </summary>
        public string WEIGHT;
        /// <summary>
        /// Every encode_ and decode_ method tests only for the exact string "English"; any other
        /// value is handled as metric.
        /// </summary>
        public string units = "Metric";

        /// <summary>
        /// Set from the save dialog; WriteToPCF overwrites this path, and the fabrication export
        /// passes it to ExportToPCF.
        /// </summary>
        public string PCFFile = "";
        public bool multipleSelection = false;
        /// <summary>
        /// Read once when the object is constructed, so later changes to the environment variable
        /// are not seen by this instance.
        /// </summary>
        public string LicenseServer = System.Environment.GetEnvironmentVariable("QUAROTO");
        /// <summary>
        /// Material names whose array index is written as ITEM-CODE; ExportPCFMEPSystem reseeds it
        /// with "Unknown" at index 0 and GetMaterialIndex appends new names.
        /// </summary>
        string[] Materials = new string[0];

        /// <summary>
        /// ReadProductIni may replace the default 12000, first from product.ini and then from the
        /// USEPORT environment variable; UDP makes StartClient delegate to UDPStartClient.
        /// </summary>
        public int Port = 12000;
        public bool UDP = false;
        public string OPER_TEMP = "";
        public string OPER_PRES = "";
        /// <summary>
        /// Sends one request and returns the reply text, or a message beginning with "Error" when
        /// the connection cannot be made; every caller detects failure by searching the reply for
        /// "Error". contactLicServer only changes the wording of that failure message.
        /// </summary>
        public string StartClient(String server, String request, bool contactLicServer)
        {
            Thread HelpHere = Thread.CurrentThread;
            string CurThreadnm = HelpHere.Name;
            TcpClient clientSocket = new TcpClient();
            byte[] Outstream;
            // ctr is a 1-based position into the decoded reply, used when copying characters up to
            // the first NUL.
            int ctr = 1;
            string ret_val = "";
            string noconnectmessage = "Error, Not able to contact remote machine " + server + "@ TCP Port:" + Port.ToString() + ". Possible causes are " +  System.Environment.NewLine + "1. QUAROTO service is not running in server " + server + "@ TCP Port:" + Port.ToString() + " or" + System.Environment.NewLine +
                    "2. You might be running an old version of QUAROTO in the Server " + server;


            if (contactLicServer)
            {
                noconnectmessage = "Error,Not able to contact remote machine " + server + "@ TCP Port:" + Port.ToString() + ". Possible causes are " + System.Environment.NewLine + "1. License Server is not running in server " + server + "@ TCP Port:" + Port.ToString() + " or" + System.Environment.NewLine +
                        "2. You may not have internet access in this machine";
            }
            try
            {
                // In UDP mode no TCP connection is made; the request gets the same ",<EOF>"
                // terminator and the UDP reply is returned as it is.
                if (!UDP)
                {
                    clientSocket.Connect(server, Port);
                }
                else
                {
                    request = request + ",<EOF>";
                    ret_val = UDPStartClient(server, request, Port);
                    return ret_val;
                }
            }
            catch (Exception)
            {
                // A failed connect returns the prepared message at once, so nothing is sent and
                // the caller sees a reply containing "Error".
                lock (HelpHere)
                {
                    string RetValue = noconnectmessage;
                    return RetValue;
                }
            }
            // Encoding.Default is used both to encode the request and to decode the reply, so
            // non-ASCII text such as a user name depends on this machine's default encoding.
            request = request + ",<EOF>";
            Outstream = System.Text.Encoding.Default.GetBytes(request.ToCharArray());
            clientSocket.GetStream().Write(Outstream, 0, Outstream.Length);

            // Polls until the first bytes arrive, pumping Windows Forms messages between checks so
            // the Revit window keeps processing input while the reply is awaited.
            while (!clientSocket.GetStream().DataAvailable)
                System.Windows.Forms.Application.DoEvents();

            if (clientSocket.GetStream().DataAvailable)
            {
                NetworkStream serverStream = clientSocket.GetStream();
                // Only one read of up to 1025 bytes is made; the buffer starts zero-filled, so
                // positions past the received bytes decode as NUL characters.
                byte[] inStream = new byte[1025];
                serverStream.Read(inStream, 0, inStream.Length);
                string returndata = System.Text.Encoding.Default.GetString(inStream);
                // Copies characters up to the first NUL, which drops the zero-filled tail; for
                // example a reply of "Nil" becomes ret_val "Nil".
                while (returndata[ctr - 1] != 0)
                {
                    ret_val += returndata[ctr - 1];
                    ctr++;
                }
                lock (HelpHere)
                {

                }
            }
            clientSocket.Close();
            return ret_val;
        }
        /// <summary>
        /// UDP counterpart of StartClient: one ASCII datagram out and one back, with the request
        /// already carrying ",&lt;EOF&gt;"; any exception while sending or receiving becomes the
        /// prepared "Error" message.
        /// </summary>
        public string UDPStartClient(String server, String request, Int32 port)
        {
            UdpClient clientSocket = new UdpClient();
            clientSocket.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.IpTimeToLive, true);
            // For UdpClient, Connect only sets the default remote endpoint used by Send; no packet
            // is exchanged, so an unreachable server shows up during Send or Receive.
            clientSocket.Connect(server, port);
            string noconnectmessage = "Error, Not able to contact remote machine " + server + "@ UDP Port:" + port.ToString() + ". Possible causes are " + System.Environment.NewLine + "1. QUAROTO service is not running in server " + server + "@ UDP Port:" + port.ToString() + " or" + System.Environment.NewLine +
                    "2. You might be running an old version of QUAROTO (V9.00 or earlier) in the Server " + server;

            try
            {
                String responseData = string.Empty;
                Byte[] sendBytes = Encoding.ASCII.GetBytes(request);
                clientSocket.Send(sendBytes, sendBytes.Length);

                // Receive blocks until a datagram arrives and overwrites endPoint with the
                // sender's address; the initial value only fixes the address family.
                IPEndPoint endPoint = new IPEndPoint(IPAddress.Any, port);
                Byte[] receiveBytes = clientSocket.Receive(ref endPoint);
                responseData = Encoding.ASCII.GetString(receiveBytes);
                clientSocket.Close();
                return (responseData);
            }
            catch (Exception)
            {
                clientSocket.Close();

                return noconnectmessage;
            }
        }
        /// <summary>
        /// Asks the server to free the license held for this user; no request is made for the
        /// product code set by InitProduct's first branch, and an error reply is shown with its
        /// "Error, " prefix removed.
        /// </summary>
        public void ReleaseLicense(string productName)
        {
            if (pcode == CAEPIPE3DH)
                return;
           
            if (LicenseServer == "")
            {
                return;
            }
            string request = RELEASE_LICENSE.ToString() + "," + productName + "," + System.Environment.UserName;
            string msg = StartClient(LicenseServer, request, false);
            if (msg.IndexOf("Error") != -1)
            {
                TaskDialog.Show("Error", msg.Replace("Error, ", ""));
                return;
            }
        }
        /// <summary>
        /// Takes the last character as a digit n, parses the first n characters as hexadecimal and
        /// subtracts 0x17; for example "1F2" gives n = 2, 0x1F = 31, result 8. A non-digit last
        /// character or bad hex throws, which CheckLicense's catch turns into an error message.
        /// </summary>
        public int Decode(string x)
        {
            int n = int.Parse(x.Substring(x.Length - 1, 1));

            int xx = Convert.ToInt32(x.Substring(0, n), 16) - 0x17;
            return xx;

        }
        /// <summary>
        /// The last three characters must each be one digit and go into hel[1..3], with hel[0] left
        /// at zero; the third digit says how many leading characters to read as hex, and that value
        /// minus 200 plus 68 must equal pcode. For example "12C003" reads "12C" = 300, giving 168.
        /// </summary>
        public bool DecodeRetVal(string ecode)
        {
            try
            {
                string UserString;
                int n;

                short[] hel = new short[4];

                // Substring throws for strings shorter than three characters; the catch below
                // shows the message and returns false.
                UserString = ecode.Substring(ecode.Length - 3);

                for (int x = 1; x <= 3; x++)
                {
                    hel[x] = Convert.ToInt16(UserString.Substring(x - 1, 1));


                }

                n = (Convert.ToInt32(ecode.Substring(0, hel[3]), 16) - 200) + 68;

                if (n == pcode)
                {
                    return true;
                }
                return false;
            }

            catch (Exception ex)
            {
                TaskDialog.Show("Error", ex.Message);
                return false;
            }



        }
        /// <summary>
        /// Runs up to four requests in order and stops at the first reply containing "Error"; the
        /// returned string is either that error text or the final CHECK_LICENSE reply, which
        /// validateLicense then inspects.
        /// </summary>
        public string CheckLicense(string productName, long productCode)
        {
            try
            {
                if (LicenseServer == "")
                {
                    return "Error, Environmental variable QUAROTO not defined";
                }


                // First request only confirms that the server answers.
                string request = CHECK_CONNECTION.ToString();
                string msg = StartClient(LicenseServer, request, false);
                if (msg.IndexOf("Error") != -1)
                {
                    return (msg);
                }
                // The product-check reply must be in Decode's format; a decoded value of 22 is
                // reported as no license available.
                request = CHECK_PRODUCT.ToString() + "," + productName;
                msg = StartClient(LicenseServer, request, false);
                if (msg.IndexOf("Error") != -1)
                {
                    return (msg);
                }
                if (Decode(msg) == 22)
                {
                    return ("Error, License NOT available or License NOT activated");
                }
                // Any renewal reply that is neither "Nil" nor contains "Error" ends the check as
                // expired, so only "Nil" or an error reply lets it go on to the final request.
                request = RENEW_LICENSE.ToString() + "," + productName;
                msg = StartClient(LicenseServer, request, false);
                if (msg.IndexOf("Error") == -1 && msg != "Nil")
                {
                    return ("Error, License Expired.");
                }
                // Final request carries product name, product code and Windows user name; its
                // reply is returned whether or not it contains "Error".
                request = CHECK_LICENSE.ToString() + "," + productName + "," + productCode.ToString() + "," + System.Environment.UserName;
                msg = StartClient(LicenseServer, request, false);
                if (msg.IndexOf("Error") != -1)
                {
                    return (msg);
                }
                return (msg);
            }
            catch (Exception ex)
            {
                // Exceptions, including a Decode failure on an unexpected reply, become an "Error,
                // " message so callers handle them like server errors.
                return "Error, " + ex.Message;
            }
        }
        /// <summary>
        /// Reads transport settings from product.ini in the given folder, then lets environment
        /// variables override them. File.ReadLines throws if the file is missing, and InitProduct
        /// does not catch that.
        /// </summary>
        public void ReadProductIni(string app)
        {
            string PortEnv, typeEnv, filePath = app + "\\product.ini";
            string[] lines;
            foreach (string line in File.ReadLines(filePath))
            {
                string s = line.ToLower();
                if (s.IndexOf("useport") != -1)
                {
                    lines = line.Split('=');
                    if (lines.Length > 1)
                    {
                        // lines[1] is the text between the first and second '='; TryParse accepts
                        // surrounding spaces, so "UsePort = 12500" gives 12500, while an
                        // unparsable value resets Port to 12000.
                        if (!Int32.TryParse(lines[1], out Port))
                        {
                            Port = 12000;
                        }
                    }
                }
                // Both the key and "udp" may appear anywhere in the lowercased line, as in
                // "Port_Type=UDP"; this method only ever turns UDP on.
                if (s.IndexOf("port_type") != -1)
                {
                    if (s.IndexOf("udp") != -1)
                    {
                          UDP = true;
                    }
                }
            }
            // Environment values are applied after the file, so USEPORT wins over the product.ini
            // port.
            PortEnv = System.Environment.GetEnvironmentVariable("USEPORT");
            if (!string.IsNullOrEmpty(PortEnv))
            {
                Int32.TryParse(PortEnv, out Port);
            }
            // PORT_TYPE must equal "udp" ignoring case; any other value leaves the setting from
            // the file unchanged.
            typeEnv = System.Environment.GetEnvironmentVariable("PORT_TYPE");
            if (!string.IsNullOrEmpty(typeEnv))
            {
                if (typeEnv.ToLower() == "udp")
                {
                    UDP = true;
                }
            }
        }
        /// <summary>
        /// Replaces the parameter names used for temperature, pressure and weight from
        /// Revit\config_revit.ini under the given folder. Keys match anywhere in the lowercased
        /// line, and the value is the text between the first and second ':', trimmed; for example
        /// "Oper Temperature : Design Temp" sets OPER_TEMP to "Design Temp". A later matching line
        /// overwrites an earlier one.
        /// </summary>
        public void ReadConfigIni(string app)
        {
            string filePath = app + "\\Revit\\config_revit.ini";
            string[] lines;
            foreach (string line in File.ReadLines(filePath))
            {
                string s = line.ToLower();
                if (s.IndexOf("oper temperature") != -1)
                {
                    lines = line.Split(':');
                    if (lines.Length > 1)
                    {
                        OPER_TEMP = lines[1].Trim();
                    }
                }
                if (s.IndexOf("oper pressure") != -1)
                {
                    lines = line.Split(':');
                    if (lines.Length > 1)
                    {
                        OPER_PRES = lines[1].Trim();
                    }
                }
                if (s.IndexOf("dry weight") != -1)
                {
                    lines = line.Split(':');
                    if (lines.Length > 1)
                    {
                        WEIGHT = lines[1].Trim();
                    }
                }
            }
        }
        /// <summary>
        /// Loads port settings, and for MEP export also the parameter names, then sets product and
        /// pcode from marker files; returning false makes both export methods stop before any
        /// license request.
        /// </summary>
        public bool InitProduct(bool Fabrication)
        {
            // bin_folder is the parent of the assembly's own folder; for an assembly in
            // C:\App\Revit it is C:\App, which is where product.ini and the executables are looked
            // for.
            string location = System.Reflection.Assembly.GetExecutingAssembly().Location;
            string bin_folder = System.IO.Directory.GetParent(Path.GetDirectoryName(location)).FullName;
            ReadProductIni(bin_folder);
            // Fabrication export skips the parameter-name defaults and config file because only
            // the MEP writer reads them.
            if (!Fabrication)
            {
                OPER_TEMP = "Temperature";
                OPER_PRES = "Pressure";
                WEIGHT = "Weight";
                ReadConfigIni(bin_folder);
            }

            // Marker files are tested in this order and the first match wins; the code set here is
            // the one that validateLicense and ReleaseLicense treat as needing no server contact.
            if ((File.Exists(bin_folder + "\\CAEPIPE3D.exe"))
            && (File.Exists(bin_folder + "\\caepipe.dll")))
            {
                product = "SOFTWARE\\CAEPIPE3D";
                pcode = CAEPIPE3DH;
                return true;
            }
            else
            if (File.Exists(bin_folder + "\\CAEPIPE3D.exe") && (File.Exists(bin_folder + "\\caepipe.dll") == false))
            {
                product = "SOFTWARE\\CAEPIPE3D";
                pcode = CAEPIPE3D;
                return true;
            }
            else if (File.Exists(bin_folder + "\\CPTOPS.exe"))
            {
                product = "SOFTWARE\\checkSTRESSNUKEPCF";
                pcode = CHECKSTRESSNUKEPCF;
                return true;
            }
            else if (File.Exists(bin_folder + "\\KP2CII.exe"))
            {
                product = "SOFTWARE\\checkSTRESSIIPCF";
                pcode = CHECKSTRESSIIPCF;
                return true;
            }
            else if (File.Exists(bin_folder + "\\checkstress.exe"))
            {
                product = "SOFTWARE\\checkSTRESSPCF";
                pcode = CHECKSTRESSIIPCF;
                return true;
            }
            else if (System.IO.File.Exists(bin_folder + "\\Manuals\\CATIA.pdf"))
            {
                product = "SOFTWARE\\CATIA2KP";
                pcode = CATIA2KP;
                return true;
            }
            else if (File.Exists(bin_folder + "\\Manuals\\AUTOPLANT.pdf"))
            {
                product = "SOFTWARE\\AT2KP";
                pcode = AUTOPLANT2KP;
                return true;
            }
            else if (File.Exists(bin_folder + "\\Manuals\\PCF.pdf"))
            {
                product = "SOFTWARE\\PCF2KP";
                pcode = PCF2KP;
                return true;
            }
            else
            {
                // No marker file found: the user is told and no product or code is set.
                TaskDialog.Show("Error", "Cannot determine the Product. Contact Program vendor for details");
                return false;
            }
        }
        /// <summary>
        /// Case-insensitive lookup that appends unknown names; because Materials is passed by ref,
        /// the caller's array grows. For example with {"Unknown","Steel"}, "steel" returns 1 and
        /// "Copper" resizes the array to three and returns 2.
        /// </summary>
        public int GetMaterialIndex(string value, ref string[] Materials)
        {
            int index = Array.FindIndex(Materials, x => x.Equals(value,
                      StringComparison.OrdinalIgnoreCase));
            // If no match was found in Materials, add a new element and again get index
            if (index == -1)
            {
                Array.Resize(ref Materials, Materials.Length + 1);
                Materials[Materials.Length - 1] = value;
                index = Materials.Length - 1;
            }
            return index;
        }
        /// <summary>
        /// Resolves an element's material name to a table index by trying sources in order: the
        /// pipe type's material, an instance "Material" parameter holding an element id, the
        /// element's first material id, then a "Material" parameter stored as text. The first
        /// source that yields a name wins, and commas in names taken from Material elements become
        /// hyphens.
        /// </summary>
        public int GetMaterial(Element elem, ref string[] Materials)
        {
            if (elem is Pipe)
            {
                PipeType type = (elem as Pipe).PipeType;
                Parameter param = type.get_Parameter(BuiltInParameter.STRUC_PIPE_MATERIAL);
                if (param != null)
                {
                    Material type_Material = elem.Document.GetElement(param.AsElementId()) as Material;
                    if (type_Material != null)
                    {
                        String elem_st = (type_Material.Name).Replace(',', '-');
                        return GetMaterialIndex(elem_st, ref Materials);
                    }
                }
            }
            // Instance parameter named "Material"; only element-id storage is handled here, and
            // text storage is left to the final fallback.
            Parameter param1 = elem.LookupParameter("Material");
            if ( (param1 != null) && (param1.StorageType == StorageType.ElementId))
            {
                ElementId param_Id = param1.AsElementId();
                if (param_Id != ElementId.InvalidElementId)
                {
                    Material param_Material = elem.Document.GetElement(param_Id) as Material;
                    if (param_Material != null)
                    {
                        String elem_st = (param_Material.Name).Replace(',', '-');
                        return GetMaterialIndex(elem_st, ref Materials);
                    }
                }
            }
            // GetMaterialIds(false) returns the element's non-paint materials; the first one that
            // resolves to a Material is used.
            ICollection<ElementId> materials = elem.GetMaterialIds(false);
            foreach (ElementId material in materials)
            {
                Material mat = elem.Document.GetElement(material) as Material;
                if (mat != null)
                {
                    String elem_st = (mat.Name).Replace(',', '-');
                    return GetMaterialIndex(elem_st, ref Materials);
                }
            }
            // Last attempt: a text-stored "Material" value is used as it is, commas included, and
            // an element-id value is resolved as above.
            param1 = elem.LookupParameter("Material");
            if (param1 != null)
            {
                string param_str = string.Empty;
                switch (param1.StorageType)
                {
                    case StorageType.String:
                        param_str = param1.AsString();
                        break;
                    case StorageType.ElementId:
                        ElementId param_Id = param1.AsElementId();
                        if (param_Id != ElementId.InvalidElementId)
                        {
                            Material param_Material = elem.Document.GetElement(param_Id) as Material;
                            if (param_Material != null)
                            {
                                param_str = param_Material.Name;
                                param_str = param_str.Replace(',', '-');
                            }
                        }
                        break;
                }
                if (!string.IsNullOrEmpty(param_str))
                {
                    return GetMaterialIndex(param_str, ref Materials);
                }
            }
            // Index 0 is the "Unknown" entry that ExportPCFMEPSystem seeds before writing.
            return 0; // Unknown
        }
        /// <summary>
        /// Case-insensitive substring search of the keyword in the family name, type name, instance
        /// name and the "Description" parameter; any hit returns true.
        /// </summary>
        public bool ScanCompDesc(FamilyInstance fitting, string str)
        {
            string Fam_Name = fitting.Symbol.Family.Name;
            string Sym_Name = fitting.Symbol.Name;
            string Fit_Name = fitting.Name;
            string compdesc = "";
            Parameter compdesc_param = fitting.LookupParameter("Description");
            // AsString can return null for an unset value, so it is replaced with an empty string
            // before searching.
            if (compdesc_param != null)
                compdesc = compdesc_param.AsString() ?? "";

            if (Fam_Name.IndexOf(str, StringComparison.OrdinalIgnoreCase) >= 0)
                return true;
            if (Sym_Name.IndexOf(str, StringComparison.OrdinalIgnoreCase) >= 0)
                return true;
            if (Fit_Name.IndexOf(str, StringComparison.OrdinalIgnoreCase) >= 0)
                return true;
            if (compdesc.IndexOf(str, StringComparison.OrdinalIgnoreCase) >= 0)
                return true;
            return false;

        }
        /// <summary>
        /// Converts a length in display units back to Revit feet, rounded to two decimals: 100 mm
        /// gives 0.328 ft, which rounds to 0.33 ft (about 100.58 mm when converted back).
        /// </summary>
        public double encode_double(double value)
        {
            if (units == "English")
                return System.Math.Round(value / 12.0, 2);
            return System.Math.Round(value / 304.8, 2);
        }

        /// <summary>
        /// Converts Revit internal feet to inches or millimetres rounded to two decimals; 0.5 ft
        /// gives 6 in or 152.4 mm.
        /// </summary>
        public double decode_double(double value)
        {
            if (units == "English")
                return System.Math.Round(UnitUtils.ConvertFromInternalUnits(value, UnitTypeId.Inches), 2);
            return System.Math.Round(UnitUtils.ConvertFromInternalUnits(value, UnitTypeId.Millimeters), 2);
        }
        /// <summary>
        /// Converts Revit's internal temperature value to Fahrenheit or Celsius, rounded to two
        /// decimals.
        /// </summary>
        public double decode_temp(double value)
        {
            if (units == "English")
                return System.Math.Round(UnitUtils.ConvertFromInternalUnits(value, UnitTypeId.Fahrenheit), 2);
            return System.Math.Round(UnitUtils.ConvertFromInternalUnits(value, UnitTypeId.Celsius), 2);
        }
        /// <summary>
        /// Converts internal pressure to psi for English units or bar for metric, rounded to two
        /// decimals.
        /// </summary>
        public double decode_pressure(double value)
        {
            if (units == "English")
                return System.Math.Round(UnitUtils.ConvertFromInternalUnits(value, UnitTypeId.PoundsForcePerSquareInch), 2);

            return System.Math.Round(UnitUtils.ConvertFromInternalUnits(value, UnitTypeId.Bars), 2);
        }
        /// <summary>
        /// Weight is written in force units, pounds-force or kilograms-force, rounded to two
        /// decimals.
        /// </summary>
        public double decode_weight(double value)
        {
            if (units == "English")
                return System.Math.Round(UnitUtils.ConvertFromInternalUnits(value, UnitTypeId.PoundsForce), 2);

            return System.Math.Round(UnitUtils.ConvertFromInternalUnits(value, UnitTypeId.KilogramsForce), 2);
        }
        /// <summary>
        /// NS comes from the connector itself; OD and wall thickness come only from a Pipe attached
        /// to it, so a connector joined to another fitting or left open leaves them unchanged.
        /// </summary>
        public void GetDiaThk(Connector C, ref double NS, ref double OD, ref double wt)
        {
            // Nominal size is the connector diameter converted; a 0.25 ft radius gives 0.5 ft,
            // written as 152.4 mm or 6 in.
            NS = decode_double(C.Radius * 2);
            // When several pipes are attached, the last one enumerated supplies OD and thickness.
            foreach (Connector c in C.AllRefs)
            {
                Pipe p = c.Owner as Pipe;
                if (p != null)
                {
                    Parameter param = p.get_Parameter(BuiltInParameter.RBS_PIPE_OUTER_DIAMETER);
                    if (param != null)
                    {
                        OD = decode_double(param.AsDouble());
                    }
                    Parameter param1 = p.get_Parameter(BuiltInParameter.RBS_PIPE_WALL_THICKNESS);
                    if (param1 != null)
                    {
                        wt = decode_double(param1.AsDouble());
                    }
                }
            }
        }
        /// <summary>
        /// Sets type and skey from the connector count and then from name keywords; later keyword
        /// checks overwrite earlier ones. For connector counts other than 1 to 4 neither field is
        /// assigned, so the previous values stay.
        /// </summary>
        public void GetFittingType(FamilyInstance fitting)
        {
            ConnectorSet connectorSet = fitting.MEPModel.ConnectorManager.Connectors;
            int conn_cnt = connectorSet.Size;
            // A single connector is a cap unless the names mention "PLUG" or "SUPPORT"; SUPPORT is
            // checked last and wins when both match.
            if (conn_cnt == 1)
            {
                type = "CAP";
                skey = "KAPF";
                if (ScanCompDesc(fitting, "PLUG"))
                {
                    type = "CAP";
                    skey = "PLUG";
                }
                if (ScanCompDesc(fitting, "SUPPORT"))
                {
                    type = "SUPPORT";
                    skey = "HANG";
                }
            }
            else if (conn_cnt == 2)
            {
                Connector[] conn = new Connector[conn_cnt];
                int i = 0;
                foreach (Connector c in connectorSet)
                    conn[i++] = c;
                double dia1 = conn[0].Radius * 2;
                double dia2 = conn[1].Radius * 2;
                // Diameters are in Revit feet, so the 0.001 tolerance is about 0.3 mm; connectors
                // that differ by more make the fitting a reducer.
                if (System.Math.Abs(dia1 - dia2) > 0.001)
                {
                    type = "REDUCER";
                    skey = "RC**";
                    if (ScanCompDesc(fitting, "Eccentric"))
                    {
                        type = "REDUCER-ECCENTRIC";
                        skey = "RE**";
                    }
                }
                else
                {
                    // Equal-size two-connector fittings start as a miscellaneous component and are
                    // refined by keywords in order, the last match winning; "Flanged Valve"
                    // matches "Flange" and then "Valve", ending as VALVE with skey VL**.
                    type = "MISC-COMPONENT";
                    skey = "CH**";
                    if (ScanCompDesc(fitting, "Flange"))
                    {
                        type = "FLANGE";
                        skey = "FL**";
                    }
                    // "Radius" alone also marks an elbow, as do "Elbow" and "Bend" below.
                    if (ScanCompDesc(fitting, "Radius"))
                    {
                        type = "ELBOW";
                        skey = "EL**";
                    }
                    if (ScanCompDesc(fitting, "Elbow") || ScanCompDesc(fitting, "Bend"))
                    {
                        type = "ELBOW";
                        skey = "EL**";
                    }
                    if (ScanCompDesc(fitting, "Valve"))
                    {
                        type = "VALVE";
                        skey = "VL**";
                    }
                    if (ScanCompDesc(fitting, "Coupling"))
                    {
                        type = "COUPLING";
                        skey = "CP**";
                    }
                    if (ScanCompDesc(fitting, "Filter"))
                    {
                        type = "FILTER";
                        skey = "FL**";
                    }
                    if (ScanCompDesc(fitting, "Instrument"))
                    {
                        type = "INSTRUMENT";
                        skey = "IN**";
                    }
                }
            }
            else if (conn_cnt == 3)
            {
                // Three connectors default to a tee; "Instrument" is checked after "Valve" and
                // wins when both appear.
                type = "TEE";
                skey = "TE**";
                if (ScanCompDesc(fitting, "Valve"))
                {
                    type = "VALVE-3WAY";
                    skey = "V3**";
                }
                if (ScanCompDesc(fitting, "Instrument"))
                {
                    type = "INSTRUMENT-3WAY";
                    skey = "C3**";
                }
            }
            else if (conn_cnt == 4)
            {
                // Four connectors default to a cross, with the same Valve-then-Instrument
                // precedence as the tee.
                type = "CROSS";
                skey = "CR**";
                if (ScanCompDesc(fitting, "Valve"))
                {
                    type = "VALVE-4WAY";
                    skey = "V4**";
                }
                if (ScanCompDesc(fitting, "Instrument"))
                {
                    type = "INSTRUMENT-4WAY";
                    skey = "C4**";
                }
            }
        }
        /// <summary>
        /// Returns the point where two lines meet, or null when they are parallel or pass each
        /// other; it solves for the closest points P1 + t·V1 and P2 + s·V2 and accepts them only if
        /// they coincide.
        /// </summary>
        public XYZ FindIntersection(XYZ P1, XYZ V1, XYZ P2, XYZ V2)
        {
            XYZ w = P1 - P2;
            double a = V1.DotProduct(V1);
            double b = V1.DotProduct(V2);
            double c = V2.DotProduct(V2);
            double d = V1.DotProduct(w);
            double e = V2.DotProduct(w);
            // den is zero exactly when V1 and V2 are parallel, so the closest points are not
            // unique.
            double den = a * c - b * b;
            if (Math.Abs(den) < 1e-9)
                return null; // Parallel lines (no unique intersection)
            // Solve for t and s
            double t = (b * e - c * d) / den;
            double s = (a * e - b * d) / den;
            // Points on both lines closest to each other
            XYZ elbow_pt = P1 + t * V1;
            XYZ P2_adj = P2 + s * V2;
            // Tolerance is in Revit feet; skew lines farther apart than this give null, and the
            // caller then omits the centre point.
            double sp_tol = 1E-6;
            if ((elbow_pt - P2_adj).GetLength() < sp_tol)
                return elbow_pt;
            return null;
        }
        /// <summary>
        /// Finds the least-squares point nearest to three lines by summing, for each line, the
        /// projection I − v·vᵀ onto the plane perpendicular to v and solving Σ(I − v·vᵀ)x = Σ(I −
        /// v·vᵀ)p; null is returned only when that 3×3 system is singular.
        /// </summary>
        public static XYZ IntersectThreeLines(XYZ p1, XYZ v1, XYZ p2, XYZ v2, XYZ p3, XYZ v3)
        {
            // Normalizing is needed because I − v·vᵀ is a projection only for unit vectors.
            v1 = v1.Normalize();
            v2 = v2.Normalize();
            v3 = v3.Normalize();
            // Build the least squares matrix
            var A = new double[3, 3];
            var B = new double[3];
            // Adds one line's projection matrix into A and its projected point into B; the three
            // calls accumulate the normal equations.
            void AddLine(XYZ p, XYZ v)
            {
                double x = v.X, y = v.Y, z = v.Z;

                // Outer product of v with itself (I - v v^T)
                A[0, 0] += 1 - x * x;
                A[0, 1] += -x * y;
                A[0, 2] += -x * z;

                A[1, 0] += -y * x;
                A[1, 1] += 1 - y * y;
                A[1, 2] += -y * z;

                A[2, 0] += -z * x;
                A[2, 1] += -z * y;
                A[2, 2] += 1 - z * z;

                // Right-hand side: (I - v v^T) * p
                B[0] += (1 - x * x) * p.X - x * y * p.Y - x * z * p.Z;
                B[1] += -y * x * p.X + (1 - y * y) * p.Y - y * z * p.Z;
                B[2] += -z * x * p.X - z * y * p.Y + (1 - z * z) * p.Z;
            }
            AddLine(p1, v1);
            AddLine(p2, v2);
            AddLine(p3, v3);
            // Solve the 3x3 system using Cramer's rule
            double det = A[0, 0] * (A[1, 1] * A[2, 2] - A[1, 2] * A[2, 1])
                       - A[0, 1] * (A[1, 0] * A[2, 2] - A[1, 2] * A[2, 0])
                       + A[0, 2] * (A[1, 0] * A[2, 1] - A[1, 1] * A[2, 0]);
            // The determinant vanishes when all three directions are parallel, since every
            // projection then loses the same direction.
            if (Math.Abs(det) < 1e-9)
                return null; // No unique intersection

            // Cramer's rule: each coordinate is the determinant with that column of A replaced by
            // B, divided by det.
            double detX = B[0] * (A[1, 1] * A[2, 2] - A[1, 2] * A[2, 1])
                        - A[0, 1] * (B[1] * A[2, 2] - A[1, 2] * B[2])
                        + A[0, 2] * (B[1] * A[2, 1] - A[1, 1] * B[2]);

            double detY = A[0, 0] * (B[1] * A[2, 2] - A[1, 2] * B[2])
                        - B[0] * (A[1, 0] * A[2, 2] - A[1, 2] * A[2, 0])
                        + A[0, 2] * (A[1, 0] * B[2] - B[1] * A[2, 0]);

            double detZ = A[0, 0] * (A[1, 1] * B[2] - B[1] * A[2, 1])
                        - A[0, 1] * (A[1, 0] * B[2] - B[1] * A[2, 0])
                        + B[0] * (A[1, 0] * A[2, 1] - A[1, 1] * A[2, 0]);

            var intersection = new XYZ(detX / det, detY / det, detZ / det);

            double tol = 1e-6;
            // |(x − p) × v| with unit v is the perpendicular distance from the computed point to
            // each line.
            double d1 = ((intersection - p1).CrossProduct(v1)).GetLength();
            double d2 = ((intersection - p2).CrossProduct(v2)).GetLength();
            double d3 = ((intersection - p3).CrossProduct(v3)).GetLength();

            if (d1 <= tol || d2 <= tol || d3 <= tol)
                return intersection; // Intersection point
            else
                return intersection;
        }
        /// <summary>
        /// Returns the bend radius from two tangent points and directions: Angle receives the angle
        /// between the directions in degrees, and the radius is |p2 − p1|·tan(θ/2) converted to
        /// display units and floored to two decimals. For perpendicular directions one foot apart
        /// in metric, θ = 90°, tan 45° = 1, giving 304.8.
        /// </summary>
        public double GetRadius(XYZ p1, XYZ p2, XYZ v1, XYZ v2, ref double Angle)
        {
            double dot = v1.DotProduct(v2);
            double len1 = v1.GetLength();
            double len2 = v2.GetLength();
            double cosTheta = dot / (len1 * len2);
            // Clamping keeps Acos in its domain when rounding pushes the cosine slightly past ±1.
            cosTheta = Math.Max(-1.0, Math.Min(1.0, cosTheta));
            double thetaRadians = Math.Acos(cosTheta);
            Angle = thetaRadians * 180 / Math.PI;
            double radius = decode_double(p2.DistanceTo(p1) * Math.Tan(thetaRadians / 2.0));
            return Math.Floor(radius * 100.0) / 100.0;

        }
        /// <summary>
        /// Builds the geometry and size lines of one component block from its connectors, choosing
        /// END-POINT, BRANCH and CENTRE-POINT lines by connector count and type; it returns null
        /// when the family instance has no MEP model or connector manager.
        /// </summary>
        public string GetPointsData(FamilyInstance fitting, string type)
        {
            StringBuilder endPointsStr = new StringBuilder();
            MEPModel mepModel = fitting.MEPModel;
            if (mepModel == null) return null;
            ConnectorManager connMgr = mepModel.ConnectorManager;
            if (connMgr == null) return null;
            int connCount = connMgr.Connectors.Size;
            // ENDPOINTSX holds connector origins and ENDPOINTSZ each connector's Z axis; the
            // negated Z axes are used as inward directions for centre-point and cap calculations.
            XYZ[] ENDPOINTSX = new XYZ[connCount];
            XYZ[] ENDPOINTSZ = new XYZ[connCount];
            double[] NPSArr = new double[connCount];
            double[] ODArr = new double[connCount];
            double[] WTArr = new double[connCount];
            double WT1 = 0.0, WT2 = 0.0, OD1 = 0.0, OD2 = 0.0;
            int i = 0;
            foreach (Connector conn in connMgr.Connectors)
            {
                ENDPOINTSX[i] = conn.Origin;
                Autodesk.Revit.DB.Transform T = conn.CoordinateSystem;
                ENDPOINTSZ[i] = T.BasisZ;
                GetDiaThk(conn, ref NPSArr[i], ref ODArr[i], ref WTArr[i]);
                // Reducer connectors that report no size take their OD as bore, so both ends carry
                // a number.
                if (((type == "REDUCER" || type == "REDUCER-ECCENTRIC")) && NPSArr[i] == 0.0)
                    NPSArr[i] = ODArr[i];
                i++;
            }
            // A connector with no pipe attached has OD 0; it borrows OD and thickness from another
            // connector of the same nominal size. For example an open tee branch matching the run
            // size takes the run pipe's values.
            for (int k = 0; k < connCount; k++)
            {
                if (ODArr[k] == 0.0)
                {
                    for (int j = 0; j < connCount; j++)
                    {
                        if (k == j)
                            continue;
                        if (System.Math.Abs(NPSArr[k] - NPSArr[j]) < 1e-6)
                        {
                            if (ODArr[j] != 0.0)
                            {
                                ODArr[k] = ODArr[j];
                                WTArr[k] = WTArr[j];
                                break;
                            }
                        }
                    }
                }
            }
            // dMax and dMin are used only by the four-connector case to tell run from branch
            // connectors.
            double dMax = NPSArr[0], dMin = NPSArr[0];
            for (int x = 1; x < connCount; x++)
            {
                if (NPSArr[x] > dMax) dMax = NPSArr[x];
                if (NPSArr[x] < dMin) dMin = NPSArr[x];
            }
            // Write analysis points
            if (connCount == 1)
            {
                // A cap gets a second end point one nominal bore away along the negated connector
                // Z axis; in metric a 100 mm bore becomes 0.33 ft through encode_double, so the
                // points end up about 100.58 mm apart.
                if (type == "CAP" || type == "PLUG")
                {
                    XYZ Val1 = (ENDPOINTSZ[0].Negate()).Multiply(encode_double(NPSArr[0]));
                    XYZ Val2 = (ENDPOINTSX[0].Add(Val1));
                    endPointsStr.AppendLine("    END-POINT    " + decode_double(ENDPOINTSX[0].X).ToString() + "    " + decode_double(ENDPOINTSX[0].Y).ToString() + "    " + decode_double(ENDPOINTSX[0].Z).ToString() + "    " + NPSArr[0].ToString() + "    XX    ");
                    endPointsStr.AppendLine("    END-POINT    " + decode_double(Val2.X).ToString() + "    " + decode_double(Val2.Y).ToString() + "    " + decode_double(Val2.Z).ToString() + "    " + NPSArr[0].ToString() + "    XX    ");
                    OD1 = OD2 = ODArr[0];
                    WT1 = WT2 = WTArr[0];
                }
                else
                    endPointsStr.AppendLine("    CO-ORDS    " + decode_double(ENDPOINTSX[0].X).ToString() + "    " + decode_double(ENDPOINTSX[0].Y).ToString() + "    " + decode_double(ENDPOINTSX[0].Z).ToString());
            }
            else if (connCount == 2)
            {
                // Both ends are written in connector enumeration order with their own sizes, which
                // covers reducers.
                endPointsStr.AppendLine("    END-POINT    " + decode_double(ENDPOINTSX[0].X).ToString() + "    " + decode_double(ENDPOINTSX[0].Y).ToString() + "    " + decode_double(ENDPOINTSX[0].Z).ToString() + "    " + NPSArr[0].ToString() + "    XX    ");
                endPointsStr.AppendLine("    END-POINT    " + decode_double(ENDPOINTSX[1].X).ToString() + "    " + decode_double(ENDPOINTSX[1].Y).ToString() + "    " + decode_double(ENDPOINTSX[1].Z).ToString() + "    " + NPSArr[1].ToString() + "    XX    ");
                if (type == "ELBOW")
                {
                    // The centre point is where the two inward connector axes cross; parallel or
                    // skew axes give null and no CENTRE-POINT line.
                    XYZ elbowCenter = FindIntersection(ENDPOINTSX[0], ENDPOINTSZ[0].Negate(), ENDPOINTSX[1], ENDPOINTSZ[1].Negate());
                    if (elbowCenter != null)
                    {
                        endPointsStr.AppendLine("    CENTRE-POINT    " + decode_double(elbowCenter.X).ToString() + "    " + decode_double(elbowCenter.Y).ToString() + "    " + decode_double(elbowCenter.Z).ToString());
                    }
                }
                OD1 = ODArr[0];
                OD2 = ODArr[1];
                WT1 = WTArr[0];
                WT2 = WTArr[1];
            }
            else if (connCount == 3)
            {
                if (type == "TEE" || type == "VALVE-3WAY" || type == "INSTRUMENT-3WAY")
                {
                    // Two connectors whose Z axes differ by more than 90° face roughly opposite
                    // ways and form the run, and the third is the branch. For example Z0 = (1,0,0)
                    // and Z1 = (-1,0,0) differ by 180°, so 0 and 1 are the run and 2 is the
                    // branch.
                    if (System.Math.Abs(ENDPOINTSZ[0].AngleTo(ENDPOINTSZ[1])) > System.Math.PI / 2.0)
                    {
                        endPointsStr.AppendLine("    END-POINT    " + decode_double(ENDPOINTSX[0].X).ToString() + "    " + decode_double(ENDPOINTSX[0].Y).ToString() + "    " + decode_double(ENDPOINTSX[0].Z).ToString() + "    " + NPSArr[0].ToString() + "    XX");
                        endPointsStr.AppendLine("    END-POINT    " + decode_double(ENDPOINTSX[1].X).ToString() + "    " + decode_double(ENDPOINTSX[1].Y).ToString() + "    " + decode_double(ENDPOINTSX[1].Z).ToString() + "    " + NPSArr[1].ToString() + "    XX");
                        endPointsStr.AppendLine("    BRANCH1-POINT    " + decode_double(ENDPOINTSX[2].X).ToString() + "    " + decode_double(ENDPOINTSX[2].Y).ToString() + "    " + decode_double(ENDPOINTSX[2].Z).ToString() + "    " + NPSArr[2].ToString() + "    XX");
                        // Index 1 of OD and thickness is taken from the run and index 2 from the
                        // branch connector.
                        OD1 = ODArr[0];
                        OD2 = ODArr[2];
                        WT1 = WTArr[0];
                        WT2 = WTArr[2];
                    }
                    else if (System.Math.Abs(ENDPOINTSZ[0].AngleTo(ENDPOINTSZ[2])) > System.Math.PI / 2.0)
                    {
                        endPointsStr.AppendLine("    END-POINT    " + decode_double(ENDPOINTSX[0].X).ToString() + "    " + decode_double(ENDPOINTSX[0].Y).ToString() + "    " + decode_double(ENDPOINTSX[0].Z).ToString() + "    " + NPSArr[0].ToString() + "    XX");
                        endPointsStr.AppendLine("    END-POINT    " + decode_double(ENDPOINTSX[2].X).ToString() + "    " + decode_double(ENDPOINTSX[2].Y).ToString() + "    " + decode_double(ENDPOINTSX[2].Z).ToString() + "    " + NPSArr[2].ToString() + "    XX");
                        endPointsStr.AppendLine("    BRANCH1-POINT    " + decode_double(ENDPOINTSX[1].X).ToString() + "    " + decode_double(ENDPOINTSX[1].Y).ToString() + "    " + decode_double(ENDPOINTSX[1].Z).ToString() + "    " + NPSArr[1].ToString() + "    XX");
                        OD1 = ODArr[0];
                        OD2 = ODArr[1];
                        WT1 = WTArr[0];
                        WT2 = WTArr[1];
                    }
                    else
                    {
                        // Neither pair including connector 0 forms a run, so connectors 1 and 2
                        // are the run and 0 is the branch.
                        endPointsStr.AppendLine("    END-POINT    " + decode_double(ENDPOINTSX[1].X).ToString() + "    " + decode_double(ENDPOINTSX[1].Y).ToString() + "    " + decode_double(ENDPOINTSX[1].Z).ToString() + "    " + NPSArr[1].ToString() + "    XX");
                        endPointsStr.AppendLine("    END-POINT    " + decode_double(ENDPOINTSX[2].X).ToString() + "    " + decode_double(ENDPOINTSX[2].Y).ToString() + "    " + decode_double(ENDPOINTSX[2].Z).ToString() + "    " + NPSArr[2].ToString() + "    XX");
                        endPointsStr.AppendLine("    BRANCH1-POINT    " + decode_double(ENDPOINTSX[0].X).ToString() + "    " + decode_double(ENDPOINTSX[0].Y).ToString() + "    " + decode_double(ENDPOINTSX[0].Z).ToString() + "    " + NPSArr[0].ToString() + "    XX");
                        OD1 = ODArr[1];
                        OD2 = ODArr[0];
                        WT1 = WTArr[1];
                        WT2 = WTArr[0];
                    }
                    // The tee centre is the least-squares meeting point of all three inward
                    // connector axes.
                    XYZ Pi = IntersectThreeLines(ENDPOINTSX[0], ENDPOINTSZ[0].Negate(), ENDPOINTSX[1], ENDPOINTSZ[1].Negate(), ENDPOINTSX[2], ENDPOINTSZ[2].Negate());
                    if (Pi != null)
                    {
                        endPointsStr.AppendLine("    CENTRE-POINT    " + decode_double(Pi.X).ToString() + "    " + decode_double(Pi.Y).ToString() + "    " + decode_double(Pi.Z).ToString());
                    }
                }
            }
            else if (connCount == 4)
            {
                // Smallest-size connectors become BRANCH1, BRANCH2 … and largest-size ones
                // END-POINTs; when all sizes are equal, indexes 2 and 3 are branches. OD2 and
                // thickness 2 come from the last branch written, OD1 and thickness 1 from the last
                // end.
                int CP = 1;
                for (i = 0; i < connCount; i++)
                {
                    if ((NPSArr[i] == dMin && dMax != dMin) || (dMax == dMin && (i == 2 || i == 3)))
                    {
                        endPointsStr.AppendLine("    BRANCH" + CP.ToString() + "-POINT    " + decode_double(ENDPOINTSX[i].X).ToString() + "    " + decode_double(ENDPOINTSX[i].Y).ToString() + "    " + decode_double(ENDPOINTSX[i].Z).ToString() + "    " + NPSArr[i].ToString() + "    XX    ");
                        CP += 1;
                        WT2 = WTArr[i];
                        OD2 = ODArr[i];
                    }
                    else if (NPSArr[i] == dMax)
                    {
                        endPointsStr.AppendLine("    END-POINT    " + decode_double(ENDPOINTSX[i].X).ToString() + "    " + decode_double(ENDPOINTSX[i].Y).ToString() + "    " + decode_double(ENDPOINTSX[i].Z).ToString() + "    " + NPSArr[i].ToString() + "    XX    ");
                        WT1 = WTArr[i];
                        OD1 = ODArr[i];
                    }
                }
                if (type == "CROSS" || type == "VALVE-4WAY" || type == "INSTRUMENT-4WAY")
                {
                    // The cross centre uses only the first three connectors' axes.
                    XYZ Pi = IntersectThreeLines(ENDPOINTSX[0], ENDPOINTSZ[0].Negate(), ENDPOINTSX[1], ENDPOINTSZ[1].Negate(), ENDPOINTSX[2], ENDPOINTSZ[2].Negate());
                    if (Pi != null)
                    {
                        endPointsStr.AppendLine("    CENTRE-POINT    " + decode_double(Pi.X).ToString() + "    " + decode_double(Pi.Y).ToString() + "    " + decode_double(Pi.Z).ToString());
                    }
                }
            }
            // OD and thickness lines are written for every connector count, as 0 when no value was
            // found.
            endPointsStr.AppendLine("    OUTER-DIAMETER1    " + OD1.ToString());
            endPointsStr.AppendLine("    OUTER-DIAMETER2    " + OD2.ToString());
            endPointsStr.AppendLine("    WALL-THICKNESS1    " + WT1.ToString());
            endPointsStr.AppendLine("    WALL-THICKNESS2    " + WT2.ToString());
            // The weight parameter is found by the name in WEIGHT and read as a number; without
            // such a parameter no WEIGHT line is written.
            Parameter weight_param = fitting.LookupParameter(WEIGHT);
            if (weight_param != null)
            {
                double weight = weight_param.AsDouble();
                endPointsStr.AppendLine("    WEIGHT    " + decode_weight(weight).ToString());
            }
            // Appended without a line break; GetFittingEndPoints adds one with AppendLine.
            endPointsStr.Append("    SKEY    " + skey);
            return endPointsStr.ToString();
        }
        /// <summary>
        /// Writes one fitting or accessory block: the type line, the geometry from GetPointsData,
        /// and the material index. GetFittingType has to run first because it sets the type and
        /// skey that GetPointsData uses.
        /// </summary>
        public string GetFittingEndPoints(FamilyInstance fitting)
        {
            StringBuilder endPointsStr = new StringBuilder();
            GetFittingType(fitting);
            endPointsStr.AppendLine(type);
            endPointsStr.AppendLine(GetPointsData(fitting, type));
            endPointsStr.Append("    ITEM-CODE    " + GetMaterial(fitting, ref Materials).ToString());
            return endPointsStr.ToString();
        }
        /// <summary>
        /// Reads nominal size, outer diameter and wall thickness from the pipe's built-in
        /// parameters in display units; the returned text completes an END-POINT line, giving "0
        /// XX    " for a null pipe.
        /// </summary>
        public string GetPipeDiaThk(Pipe p, ref double Dia, ref double Wthk)
        {
            double NS = 0;
            if (p != null)
            {
                NS = (decode_double(p.get_Parameter(BuiltInParameter.RBS_PIPE_STATIC_SIZE).AsDouble()));
                Dia = (decode_double(p.get_Parameter(BuiltInParameter.RBS_PIPE_OUTER_DIAMETER).AsDouble()));
                Wthk = (decode_double(p.get_Parameter(BuiltInParameter.RBS_PIPE_WALL_THICKNESS).AsDouble()));
            }
            return (NS.ToString() + "    XX    ");
        }
        /// <summary>
        /// Writes one PIPE block from the two ends of the pipe's location curve, using the same
        /// size on both end points and the pipe's material index.
        /// </summary>
        public string GetPipeEndPoints(Pipe pipe)
        {
            double Dia = 0;
            double Wthk = 0;
            LocationCurve lc = pipe.Location as LocationCurve;
            // A pipe without a location curve shows a dialog and yields an empty string, which the
            // caller still appends as a blank line.
            if (lc == null)
            {
                TaskDialog.Show("Error", "Pipe has no location curve.");
                return ("");
            }

            Curve curve = lc.Curve;
            XYZ start = curve.GetEndPoint(0);
            XYZ end = curve.GetEndPoint(1);
            // Each coordinate is converted separately into display units before formatting.
            XYZ C1 = new XYZ(decode_double(start.X), decode_double(start.Y), decode_double(start.Z));
            XYZ C2 = new XYZ(decode_double(end.X), decode_double(end.Y), decode_double(end.Z));
            string NPS = GetPipeDiaThk(pipe, ref Dia, ref Wthk);
            StringBuilder endPointsStr = new StringBuilder();
            endPointsStr.AppendLine("PIPE");
            endPointsStr.AppendLine("    END-POINT    " + C1.X.ToString() + "    " + C1.Y.ToString() + "    " + C1.Z.ToString() + "    " + NPS);
            endPointsStr.AppendLine("    END-POINT    " + C2.X.ToString() + "    " + C2.Y.ToString() + "    " + C2.Z.ToString() + "    " + NPS);
            endPointsStr.AppendLine("    OUTER-DIAMETER1    " + Dia.ToString());
            endPointsStr.AppendLine("    WALL-THICKNESS1    " + Wthk.ToString());
            endPointsStr.Append("    ITEM-CODE    " + GetMaterial(pipe, ref Materials).ToString());
            return endPointsStr.ToString();
        }
        /// <summary>
        /// Replaces the whole file with the assembled text; a write failure is shown to the user
        /// and reported as false.
        /// </summary>
        public bool WriteToPCF(string message)
        {
            try
            {
                System.IO.File.WriteAllText(PCFFile, message);
            }
            catch (System.Exception ex)
            {
                TaskDialog.Show("Error", ex.Message);
                return false;
            }
            return true;
        }
        /// <summary>
        /// A pipe reports its system directly; a family instance is resolved through the first of
        /// its connectors that belongs to a piping system, and null means none was found.
        /// </summary>
        private PipingSystem GetPipingSystemFromElement(Element e)
        {
            Pipe pipeElem = e as Pipe;
            if (pipeElem != null)
            {
                return pipeElem.MEPSystem as PipingSystem;
            }
            else
            {
                // IMPORTANT!! Get System Name from any child. No direct hooks.
                FamilyInstance fam = e as FamilyInstance;
                if (fam != null && fam.MEPModel != null)
                {
                    foreach (Connector c in fam.MEPModel.ConnectorManager.Connectors)
                    {
                        PipingSystem disSys = c.MEPSystem as PipingSystem;
                        if (disSys != null) return disSys;
                    }
                }
                return null;
            }
        }
        /// <summary>
        /// Scans every pipe, pipe fitting and pipe accessory in the document and keeps those tied
        /// to the system's id; the list is ordered pipes, then fittings, then accessories, which is
        /// the order they are written in.
        /// </summary>
        private List<Element> GetElementsInSystem(Document doc, PipingSystem system)
        {
            List<Element> items = new List<Element>();
            if (system == null) return items;
            ElementId sysId = system.Id;
            // Pipes
            var pipeCollector = new FilteredElementCollector(doc)
                .OfCategory(BuiltInCategory.OST_PipeCurves)
                .WhereElementIsNotElementType();
            foreach (Pipe p in pipeCollector.Cast<Pipe>())
            {
                // Pipes are matched by their system id.
                if (p.MEPSystem != null && p.MEPSystem.Id == sysId)
                    items.Add(p);
            }
            // Pipe Fittings
            var fittingsCollector = new FilteredElementCollector(doc)
                .OfCategory(BuiltInCategory.OST_PipeFitting)
                .WhereElementIsNotElementType();
            foreach (FamilyInstance fitting in fittingsCollector.Cast<FamilyInstance>())
            {
                if (fitting.MEPModel == null) continue;
                // A fitting is added once even when several of its connectors belong to the
                // system, because of the break.
                foreach (Connector c in fitting.MEPModel.ConnectorManager.Connectors)
                {
                    if (c.MEPSystem != null && c.MEPSystem.Id == sysId)
                    {
                        items.Add(fitting);
                        break;
                    }
                }
            }

            // Pipe Accessories

            var accessoryCollector = new FilteredElementCollector(doc)
                .OfCategory(BuiltInCategory.OST_PipeAccessory)
                .WhereElementIsNotElementType();
            foreach (FamilyInstance accessory in accessoryCollector.Cast<FamilyInstance>())
            {
                if (accessory.MEPModel == null) continue;
                foreach (Connector c in accessory.MEPModel.ConnectorManager.Connectors)
                {
                    if (c.MEPSystem != null && c.MEPSystem.Id == sysId)
                    {
                        items.Add(accessory);
                        break;
                    }
                }
            }
            return items;
        }
        /// <summary>
        /// Returns true without server contact for the product code set by InitProduct's first
        /// branch; otherwise any reply containing "Error" is shown with its prefix removed and
        /// blocks the export.
        /// </summary>
        public bool validateLicense(string product, long pcode)
        {
            if (pcode == CAEPIPE3DH)
                return true;
            string msg = CheckLicense(product, pcode);
            if (msg.IndexOf("Error") != -1)
            {
                // Replace with null removes every occurrence of "Error, " from the text shown.
                TaskDialog.Show("Error", msg.Replace("Error, ", null));
                return false;
            }
            else
                return true;
        }
        /// <summary>
        /// Lets the user pick only pipes that belong to a piping system, or family instances with
        /// at least one connector in a piping system.
        /// </summary>
        public class PipingSystemSelectionFilter : ISelectionFilter
        {
            public bool AllowElement(Element elem)
            {
                // Allow Pipe elements
                if (elem is Pipe pipeElem)
                {
                    return pipeElem.MEPSystem is PipingSystem;
                }

                // Allow FamilyInstance (such as valves or fittings) that have MEPModel
                if (elem is FamilyInstance fam)
                {
                    if (fam.MEPModel == null) return false;

                    ConnectorSet conns = fam.MEPModel.ConnectorManager.Connectors;
                    foreach (Connector c in conns)
                    {
                        if (c.MEPSystem is PipingSystem)
                            return true;
                    }
                }

                // Reject all other elements
                return false;
            }

            /// <summary>
            /// References are not filtered further; the element test above does the filtering.
            /// </summary>
            public bool AllowReference(Reference reference, XYZ position)
            {
                return true;
            }
        }
        /// <summary>
        /// Limits picking to FabricationPart elements for the multiple-objects fabrication mode.
        /// </summary>
        public class FabricationPartSelectionFilter : ISelectionFilter
        {
            public bool AllowElement(Element elem)
            {
                // Only allow FabricationPart elements
                return elem is FabricationPart;
            }

            public bool AllowReference(Reference reference, XYZ position)
            {
                return true;
            }
        }

        /// <summary>
        /// Exports fabrication parts through Revit's own PCF exporter after product and license
        /// checks; the chosen mode decides whether whole services or just the picked parts are
        /// exported. The save and selection dialogs run in that order, and cancelling either
        /// releases the license.
        /// </summary>
        public void ExportPCFFabSystem()
        {

            // Init Product
            if (!InitProduct(true))
                return;
            // Validate License
            if (!validateLicense(product, pcode))
                return;

            // Set Revit references
            UIDocument uiDocument = _uiDoc;          // _uiDoc is UIDocument stored in constructor
            Document doc = _doc;                     // _doc is Document stored in constructor
   
            // Mode flags are reset because the instance may be reused between runs.
            multipleSelection = false;
            bool fabricationMultiple = false;
            // Save PCF file dialog
            using (System.Windows.Forms.SaveFileDialog saveFileDialog = new System.Windows.Forms.SaveFileDialog())
            {
                saveFileDialog.Title = "Save PCF File";
                saveFileDialog.Filter = "PCF Files (*.pcf)|*.pcf";
                saveFileDialog.DefaultExt = "pcf";
                saveFileDialog.AddExtension = true;
                saveFileDialog.OverwritePrompt = true;
                // Cancelling the save dialog ends the run and frees the license already taken.
                if (saveFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    PCFFile = saveFileDialog.FileName;
                }
                else
                {
                    ReleaseLicense(product);
                    return;
                }
            }

            // Selection mode dialog
            TaskDialog selectionDialog = new TaskDialog("Selection") { MainInstruction = "Select Object Mode" };
            selectionDialog.AddCommandLink(TaskDialogCommandLinkId.CommandLink1, "Single System");
            selectionDialog.AddCommandLink(TaskDialogCommandLinkId.CommandLink2, "Multiple Systems");
            selectionDialog.AddCommandLink(TaskDialogCommandLinkId.CommandLink3, "Multiple Objects");
            // Closing the dialog without choosing gives Cancel; the first link leaves both flags
            // false, which selects single-system mode.
            TaskDialogResult res = selectionDialog.Show();
            if (res == TaskDialogResult.Cancel)
            {
                ReleaseLicense(product);
                return;
            }
            if (res == TaskDialogResult.CommandLink2)
                fabricationMultiple = true;
            else if (res == TaskDialogResult.CommandLink3)
                multipleSelection = true;

            if (!multipleSelection && !fabricationMultiple)
            {
                try
                {
                    // Pressing Esc during picking raises OperationCanceledException, caught below.
                    Autodesk.Revit.DB.Reference fabRef = uiDocument.Selection.PickObject(ObjectType.Element, "Select a Fabrication Part");
                    Element element = doc.GetElement(fabRef);

                    FabricationPart fabPart = element as FabricationPart;
                    if (fabPart == null)
                    {
                        TaskDialog.Show("Error", "The selected element is not a Fabrication Part.");
                        ReleaseLicense(product);
                        return;
                    }

                    // Get the ServiceId
                    int serviceId = fabPart.ServiceId;

                    // Collect all Fabrication Parts in the document
                    FilteredElementCollector collector = new FilteredElementCollector(doc);
                    // Collects every fabrication part in the document with the picked part's
                    // ServiceId, so the whole service is exported rather than only the picked
                    // part.
                    ICollection<ElementId> serviceFabricationParts = collector
                        .OfClass(typeof(FabricationPart))
                        .Cast<FabricationPart>()
                        .Where(part => part.ServiceId == serviceId)
                        .Select(part => part.Id)
                        .ToList();

                    // Export
                        Autodesk.Revit.DB.Fabrication.FabricationUtils.ExportToPCF(uiDocument.Document, serviceFabricationParts.ToList(), PCFFile);
                }
                catch (Autodesk.Revit.Exceptions.OperationCanceledException)
                {
                    ReleaseLicense(product);
                    return;
                }
                catch (Exception ex)
                {
                    TaskDialog.Show("Error", ex.Message);
                    ReleaseLicense(product);
                    return;
                }
            }
            else if (fabricationMultiple)
            {
                // Multiple selection by ServiceId:

                IList<Autodesk.Revit.DB.Reference> selectedRefs = null;
                try
                {
                    selectedRefs = uiDocument.Selection.PickObjects(ObjectType.Element, "Select multiple fabrication parts");
                }
                catch (Autodesk.Revit.Exceptions.OperationCanceledException)
                {
                    ReleaseLicense(product);
                    return;
                }

                if (selectedRefs == null || selectedRefs.Count == 0)
                    return;

                // Collect unique ServiceIds
                HashSet<long> serviceIds = new HashSet<long>();
                // Picked elements that are not fabrication parts are ignored, and the HashSet
                // keeps each ServiceId once.
                foreach (var reference in selectedRefs)
                {
                    Autodesk.Revit.DB.Element element = doc.GetElement(reference);
                    if (element is FabricationPart part)
                    {
                        long sId = part.ServiceId;
                        serviceIds.Add(sId);
                    }
                }

                List<ElementId> fabParts = new List<ElementId>();
                if (serviceIds.Count > 0)
                {
                    // Every fabrication part whose service was touched by the selection is
                    // exported.
                    FilteredElementCollector fabPartCollector = new FilteredElementCollector(doc)
                        .OfClass(typeof(FabricationPart));

                    foreach (FabricationPart fabPart in fabPartCollector)
                    {
                        if (serviceIds.Contains(fabPart.ServiceId))
                        {
                            fabParts.Add(fabPart.Id);
                        }
                    }
                }

                Autodesk.Revit.DB.Fabrication.FabricationUtils.ExportToPCF(uiDocument.Document, fabParts, PCFFile);

            }
            else
            {
                try
                {
                    // Objects mode exports exactly the picked parts; the filter keeps
                    // non-fabrication elements out of the selection.
                    IList<Autodesk.Revit.DB.Reference> selectedRefs = uiDocument.Selection.PickObjects(ObjectType.Element, new FabricationPartSelectionFilter(), "Select multiple MEP Fabrication Parts");
                    List<ElementId> selectedIds = new List<ElementId>();
                    foreach (Autodesk.Revit.DB.Reference reference in selectedRefs)
                    {
                        selectedIds.Add(reference.ElementId);
                    }
                    Autodesk.Revit.DB.Fabrication.FabricationUtils.ExportToPCF(uiDocument.Document, selectedIds, PCFFile);

                }
                catch (Autodesk.Revit.Exceptions.OperationCanceledException)
                {
                    ReleaseLicense(product);
                    return;
                }
                catch (Exception ex)
                {
                    TaskDialog.Show("Error", ex.Message);
                    ReleaseLicense(product);
                    return;
                }
            }

            // The success message is shown before the license is released.
            TaskDialog.Show("Fabrication System", "Layout is exported to PCF file " + PCFFile);
            ReleaseLicense(product);
        }

        /// <summary>
        /// Writes a PCF file from Revit MEP piping: it checks product and license, then asks for
        /// units, output file and selection mode. Next it writes the unit header, a
        /// PIPELINE-REFERENCE block per system followed by its components, any individually picked
        /// components, and finally the material table that the ITEM-CODE numbers refer to.
        /// </summary>
        public void ExportPCFMEPSystem()
        {

            // Init Product
            if (!InitProduct(false))
                return;
            // Validate License
            if (!validateLicense(product, pcode))
                return;

            // Start Processing
            Materials = new string[0];
            // Index 0 is seeded with "Unknown" so GetMaterial's fallback value 0 names a real
            // table entry.
            Array.Resize(ref Materials, Materials.Length + 1);
            Materials[Materials.Length - 1] = "Unknown";

            StringBuilder returnStr = new StringBuilder();
            UIDocument uiDocument = _uiDoc;          // _uiDoc is UIDocument stored in constructor
            Document doc = _doc;                     // _doc is Document stored in constructor
   
            multipleSelection = false;
            bool multiSystem = false;

            // The units choice has to come before any geometry is written, since every decode_
            // call reads the units field.
            TaskDialog unitDialog = new TaskDialog("Units") { MainInstruction = "Select Units" };
            unitDialog.AddCommandLink(TaskDialogCommandLinkId.CommandLink1, "Metric");
            unitDialog.AddCommandLink(TaskDialogCommandLinkId.CommandLink2, "English");
            TaskDialogResult unitResult = unitDialog.Show();
            if (unitResult == TaskDialogResult.Cancel)
            {
                ReleaseLicense(product);
                return;
      
            }

            units = (unitResult == TaskDialogResult.CommandLink2) ? "English" : "Metric";
            using (System.Windows.Forms.SaveFileDialog saveFileDialog = new System.Windows.Forms.SaveFileDialog())
            {
                saveFileDialog.Title = "Save PCF File";
                saveFileDialog.Filter = "PCF Files (*.pcf)|*.pcf";
                saveFileDialog.DefaultExt = "pcf";
                saveFileDialog.AddExtension = true;
                saveFileDialog.OverwritePrompt = true;
                if (saveFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    PCFFile = saveFileDialog.FileName;
                }
                else
                {
                    ReleaseLicense(product);
                    return;
                }
            }

            // Header unit lines have to agree with the units field, because coordinates, bores and
            // weights below are converted with the same setting.
            returnStr.AppendLine("ISOGEN-FILES  ISOCONFIG.FLS");
            if (units == "English")
            {
                returnStr.AppendLine("UNITS-BORE  INCH");
                returnStr.AppendLine("UNITS-CO-ORDS  INCH");
                returnStr.AppendLine("UNITS-WEIGHT  LBS");
                returnStr.AppendLine("UNITS-BOLT-DIA  INCH");
                returnStr.AppendLine("UNITS-BOLT-LENGTH  INCH");
            }
            else
            {
                returnStr.AppendLine("UNITS-BORE  MM");
                returnStr.AppendLine("UNITS-CO-ORDS  MM");
                returnStr.AppendLine("UNITS-WEIGHT  Kg");
                returnStr.AppendLine("UNITS-BOLT-DIA  MM");
                returnStr.AppendLine("UNITS-BOLT-LENGTH  MM");
            }

            TaskDialog selectionDialog = new TaskDialog("Selection") { MainInstruction = "Select Object Mode" };
            selectionDialog.AddCommandLink(TaskDialogCommandLinkId.CommandLink1, "Single System");
            selectionDialog.AddCommandLink(TaskDialogCommandLinkId.CommandLink2, "Multiple Systems");
            selectionDialog.AddCommandLink(TaskDialogCommandLinkId.CommandLink3, "Multiple Objects");
            TaskDialogResult res = selectionDialog.Show();
            if (res == TaskDialogResult.Cancel)
            {
                ReleaseLicense(product);
                return;
            }
            if (res == TaskDialogResult.CommandLink2)
                multiSystem = true;
            else if (res == TaskDialogResult.CommandLink3)
                multipleSelection = true;

            // systemDict collects whole systems for the two system modes, and elemList holds
            // individually picked elements for objects mode.
            Dictionary<PipingSystem, List<Element>> systemDict = new Dictionary<PipingSystem, List<Element>>();
            List<Element> elemList = new List<Element>();
            if (!multipleSelection && !multiSystem)
            {
                try
                {
                    Reference sel = uiDocument.Selection.PickObject(ObjectType.Element, "Select a pipe or fitting from the system");
                    Element selElem = doc.GetElement(sel);
                    // Picking insulation is redirected to its host pipe so the system can be
                    // found.
                    PipeInsulation ins = selElem as PipeInsulation;
                    if (ins != null)
                    {
                        ElementId hostId = ins.HostElementId;
                        if (hostId != ElementId.InvalidElementId)
                        {
                            selElem = doc.GetElement(hostId);
                        }
                    }
                    // Without a piping system there is nothing to export, so the run ends and the
                    // license is released.
                    PipingSystem pipingSystem = GetPipingSystemFromElement(selElem);
                    if (pipingSystem == null)
                    {
                        TaskDialog.Show("System", "No system found from the selected object.");
                        ReleaseLicense(product);
                        return;
                    }
                    List<Element> systemElements = GetElementsInSystem(doc, pipingSystem);
                    systemDict.Add(pipingSystem, systemElements);
                }
                catch (Autodesk.Revit.Exceptions.OperationCanceledException)
                {
                    ReleaseLicense(product);
                    return;
                }
            }
            else if (multiSystem)
            {
                try
                {
                    // Each pick contributes its system once; picks with no piping system are
                    // skipped without a message.
                    var pickedRefs = uiDocument.Selection.PickObjects(ObjectType.Element, "Select one element from each system");
                    foreach (Reference r in pickedRefs)
                    {
                        Element selElem = doc.GetElement(r);
                        PipeInsulation ins = selElem as PipeInsulation;
                        if (ins != null)
                        {
                            ElementId hostId = ins.HostElementId;
                            if (hostId != ElementId.InvalidElementId)
                            {
                                selElem = doc.GetElement(hostId);
                            }
                        }
                        PipingSystem pipingSystem = GetPipingSystemFromElement(selElem);
                        if (pipingSystem == null)
                            continue;
                        if (!systemDict.ContainsKey(pipingSystem))
                        {
                            List<Element> systemElements = GetElementsInSystem(doc, pipingSystem);
                            systemDict.Add(pipingSystem, systemElements);
                        }
                    }
                }
                catch (Autodesk.Revit.Exceptions.OperationCanceledException)
                {
                    ReleaseLicense(product);
                    return;
                }
            }
            else if (multipleSelection)
            {
                try
                {
                    // In objects mode the picked elements are written as they are, with no
                    // PIPELINE-REFERENCE, temperature or pressure lines.
                    var pickedRefs = uiDocument.Selection.PickObjects(ObjectType.Element, new PipingSystemSelectionFilter(), "Select piping system objects");
                    foreach (Reference r in pickedRefs)
                    {
                        Element selElem = doc.GetElement(r);
                        PipeInsulation ins = selElem as PipeInsulation;
                        if (ins != null)
                        {
                            ElementId hostId = ins.HostElementId;
                            if (hostId != ElementId.InvalidElementId)
                            {
                                selElem = doc.GetElement(hostId);
                            }
                        }
                        elemList.Add(selElem);  // Add element for later
                    }
                }
                catch (Autodesk.Revit.Exceptions.OperationCanceledException)
                {
                    ReleaseLicense(product);
                    return;
                }
            }


            foreach (KeyValuePair<PipingSystem, List<Element>> sys in systemDict)
            {
                PipingSystem system = sys.Key;
                List<Element> elements = sys.Value;
                // The pipeline header is written only for named systems; temperature and pressure
                // come from system parameters named by OPER_TEMP and OPER_PRES.
                if (!string.IsNullOrEmpty(system.Name))
                {
                    Parameter pressParam = system.LookupParameter(OPER_PRES);
                    Parameter tempParam = system.LookupParameter(OPER_TEMP);
                    returnStr.AppendLine("PIPELINE-REFERENCE    " + system.Name);
                    if (tempParam != null)
                        returnStr.AppendLine("    PIPELINE-TEMP    " + decode_temp(tempParam.AsDouble()).ToString());
                    else
                        returnStr.AppendLine("    PIPELINE-TEMP    " + decode_temp(294.26).ToString());
                    if (pressParam != null)
                        returnStr.AppendLine("    PIPELINE-PRES    " + decode_pressure(pressParam.AsDouble()).ToString());
                    else
                        returnStr.AppendLine("    PIPELINE-PRES    " + decode_pressure(0.0).ToString());
                }
                // Pipes become PIPE blocks and family instances, fittings and accessories alike,
                // become fitting blocks; other element kinds are skipped.
                foreach (Element el in elements)
                {
                    Pipe p = el as Pipe;
                    if (p != null)
                    {
                        returnStr.AppendLine(GetPipeEndPoints(p));
                    }
                    else
                    {
                        FamilyInstance fam = el as FamilyInstance;
                        if (fam != null)
                        {
                            returnStr.AppendLine(GetFittingEndPoints(fam));
                        }
                    }
                }
            }
            // Objects-mode elements are written after any system blocks.
            if (multipleSelection)
            {
                foreach (Element el in elemList)
                {
                    Pipe p = el as Pipe;
                    if (p != null)
                    {
                        returnStr.AppendLine(GetPipeEndPoints(p));
                    }
                    else
                    {
                        FamilyInstance fam = el as FamilyInstance;
                        if (fam != null)
                        {
                            returnStr.AppendLine(GetFittingEndPoints(fam));
                        }
                    }
                }
            }

            // The table maps each ITEM-CODE index to its name; for example {"Unknown","Steel"}
            // writes ITEM-CODE 0 with Material Unknown and ITEM-CODE 1 with Material Steel.
            for (int i = 0; i < Materials.Length; i++)
            {
                returnStr.AppendLine("ITEM-CODE    " + i.ToString());
                returnStr.AppendLine("    Material    " + Materials[i]);

            }
            // The license is released whether or not the file was written.
            if (WriteToPCF(returnStr.ToString()))
                TaskDialog.Show("MEP System", "Layout is exported to PCF file " + PCFFile);
            ReleaseLicense(product);
        }
    }
}
