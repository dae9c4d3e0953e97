/*
 * Sends the electronic filing for every selected client row and reports the outcome.
 * ProcessSelected walks ConvertHelper.DBClients.dt, shows a progress form and calls SendEfile for
 * each row whose column 2 is 1. SendEfile reads the row's XML file, logs in through ETIEengine and
 * uploads. It then writes the response into the row and saves the database; on a receipt it also
 * writes an acknowledgement file and renames the XML. Its result codes decide whether the run
 * continues, is marked as having errors or is cancelled, and each non-continue result is added to
 * ETIESendErrorLog.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Common;
using Common.ConvertClasses;
using Common.DebugClasses;
using Common.ETIE;
using System.IO;
using System.Data;
using Common.WinAPI;

using System.Security.Cryptography;
using System.Xml.Serialization;

namespace Common.UI
{
    public class ConvertHandler
    {
        /// <summary>
        /// These are the results of SendEfile. Only ERROR_LOGIN ends the run early;
        /// ERROR_STOP_CONTINUE and ERROR_STOP both just mark errors and let the loop go on to the
        /// next row.
        /// </summary>
        private const Int32 ERROR_CONTINUE = 0;
        private const Int32 ERROR_LOGIN = 1;
        private const Int32 ERROR_STOP_CONTINUE = 2;
        private const Int32 ERROR_STOP = 3;

        public ClientManager cm;

        public ConvertHandler() {
            
            cm = new ClientManager();
        }

        /// <summary>
        /// Returns FillItemsDatabase's result for the configured transmit folder.
        /// </summary>
        public Boolean GetClients()
        {
            return cm.FillItemsDatabase(null, ConvertHelper.cfg.TransmitFolder, false);
        }

        public Boolean ProcessSelected()
        {
            ETIEengine etie;
            DataTable dtClientsList;

            Int32 nCount;

            dtClientsList = ConvertHelper.DBClients.dt;

            etie = new ETIEengine(ConvertHelper.cfg);
            // Init replaces the static list, so Clear here and the later Count and View depend on
            // this call.
            ETIESendErrorLog.Init();

            ETIESendErrorLog.Clear();

            Log.WriteLine("Found clients count:{0}", dtClientsList.Rows.Count);
            // No rows and no selected rows both end with a message and return true, as every other
            // path of this method does.
            if (dtClientsList.Rows.Count <= 0)
            {
                System.Windows.Forms.MessageBox.Show("Clients' data not found!", "EFiling aborted", MessageBoxButtons.OK, MessageBoxIcon.Information);
                
                
                return true;
            }
            
            nCount = 0;
            foreach (DataRow dr in dtClientsList.Rows)
            {
                if ("1".Equals((string)dr[2]))
                {
                    nCount++;
                }
            }
            Log.WriteLine("Selected clients count:{0}", nCount);
            if (nCount <= 0)
            {
                System.Windows.Forms.MessageBox.Show("No EFiles selected!", "Send", MessageBoxButtons.OK, MessageBoxIcon.Information);

                return true;
            }

            frmProgress progressForm = new frmProgress();
            // Each selected row adds 100 before it is sent, so with 3 selected rows the bar reads
            // 100, 200 and 300 and reaches Maximum on the last one.
            progressForm.progressBar.Maximum = nCount * 100;
            progressForm.ShowInTaskbar = true;
            progressForm.bCanceled = false;
            progressForm.StartPosition = FormStartPosition.CenterScreen;
            progressForm.timerEstimation.Enabled = true;
            progressForm.Show();

            nCount = 0;

            Int32 nStopFlag;
            Boolean bFoundErrors;
            Int32 nIndex;

            bFoundErrors = false;

            nCount = 0;
            nStopFlag = ERROR_CONTINUE;
            nIndex = 0;
            foreach (DataRow dr in dtClientsList.Rows)
            {
                // Uses the same test as the count above so the bar stays in step. Column 0 is the
                // identifier logged as SSN, column 3 the XML file path (also shown as the ID) and
                // column 4 the name.
                if ("1".Equals((string)dr[2]))
                {
                    nIndex++;

                    Log.WriteLine("\nSending EFile for SSN: {0}",(string)dr[0]);
                    progressForm.lbID.Text = dr[3].ToString();
                    progressForm.lbName.Text = (string)dr[4];
                    progressForm.lbSSN.Text = (string)dr[0];
                    
                    Application.DoEvents();

                    nCount += 100;
                    progressForm.progressBar.Value = nCount;

                    Response rs = null;
                    // As an out parameter, rs is assigned on every path of SendEfile, so the error
                    // entry below can always read it.
                    nStopFlag = SendEfile(etie, dr, out rs);

                    // ERROR_LOGIN sets the form's cancel flag, which breaks the loop below just as
                    // the user pressing cancel does.
                    switch (nStopFlag)
                    {
                        case ERROR_LOGIN: // login failed, stop everything
                            progressForm.bCanceled = true;
                            break;
                        case ERROR_STOP_CONTINUE: // stop only upload
                            bFoundErrors = true;
                            break;
                        case ERROR_STOP: // stop everything
                            bFoundErrors = true;
                            break;
                        case ERROR_CONTINUE: // do not stop
                            break;
                    }
                    if (nStopFlag != ERROR_CONTINUE)
                    {
                        ETIESendErrorLog.Add((String)dr[0]+", "+(String)dr[4], rs.ResponseCode, rs.ResponseMessage);
                    }
                    // Lets the progress form handle a cancel click before the flag is checked.
                    Application.DoEvents();
                    if (progressForm.bCanceled)
                    {
                        break;
                    }
                }
            }
            progressForm.Close();
            // Read before Dispose so the result is kept after the form is gone.
            Boolean bCanceled = progressForm.bCanceled;
            progressForm.Dispose();

            if (!bCanceled)
            {
                Log.Write("INFO: Conversion Finalized ");
                if (bFoundErrors)
                {
                    Log.Write("with errors");
                    if (ETIESendErrorLog.Count() <= 0)
                    {
                        System.Windows.Forms.MessageBox.Show("EFiles Sending Completed with errors!", "Send", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                    else
                    {
                        ETIESendErrorLog.View();
                    }
                    ETIESendErrorLog.Clear();
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("EFiling successfully completed!", "Send", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                Log.WriteLine("");
            }
            else
            {
                Log.WriteLine("INFO: Conversion Canceled");
                // nStopFlag still holds the last row's result, which is what tells a login failure
                // apart from a user cancel.
                if (nStopFlag == ERROR_LOGIN)
                {
                    System.Windows.Forms.MessageBox.Show("Login failed!", "Send", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("EFiling canceled!", "Send", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            return true;
        }
        /// <summary>
        /// Returns one of the ERROR_ constants and always sets etieResponse. It builds its own
        /// response with code -998 when the file cannot be read and -997 when no ticket comes back.
        /// </summary>
        private Int32 SendEfile(ETIEengine etie, DataRow dr, out Response etieResponse)
        {
            String XMLFile, sXMLContent="";

            ServiceTicket serviceTicket;

            XMLFile = (string)dr[3];

            try
            {
                StreamReader srXML;

                srXML = File.OpenText(XMLFile);
                sXMLContent = srXML.ReadToEnd();
                srXML.Close();
            }
            catch
            {
                Log.WriteLine("ERROR[SendEfile]: Can't read XML file: \"{0}\"", XMLFile);
                etieResponse = new Response();
                etieResponse.ReceiptNumber = "";
                etieResponse.ResponseCode = "-998";
                etieResponse.ResponseMessage = "Can't read XML EFile from disk.";

                return ERROR_STOP;
            }

            // Logs in again for every row. ResponseCode 0 leads to the upload; -999 maps to
            // ERROR_STOP, and any other code maps to ERROR_LOGIN, which cancels the whole run.
            etie.SetClientInfo(sXMLContent, (string)dr[7]);

            serviceTicket = etie.Login(ConvertHelper.SLogin);
            if (serviceTicket != null)
            {
                Log.WriteLine("#LoginResponse:\nCode:{0}\nMessage:\n\n{1}\n", serviceTicket.ResponseCode, serviceTicket.ResponseMessage);
                if (serviceTicket.ResponseCode == 0)
                {
                    Log.WriteLine("SessionKey:{0}\nSessionRole:{1}\nExpiration:{2}\nUsername:{3}\nUserType:{4}\n", "(hidden)", serviceTicket.SessionRole, serviceTicket.Expiration, serviceTicket.UserName, serviceTicket.UserType);
                    Log.WriteLine("\nUploading...");
                    etieResponse = etie.Upload(serviceTicket);
                    // A null message becomes empty so that the <BR> and <br> replacements cannot
                    // throw; other casings such as <Br> are left as they are.
                    if (etieResponse.ResponseMessage == null)
                    {
                        etieResponse.ResponseMessage = "";
                    }
                    etieResponse.ResponseMessage = etieResponse.ResponseMessage.Replace("<BR>", "\r\n");
                    etieResponse.ResponseMessage = etieResponse.ResponseMessage.Replace("<br>", "\r\n");


                    Log.WriteLine("#UploadResponse:\nCode:{0}\nConfirmation Number:\"{2}\"\nMessage:\n\n{1}\n\n", etieResponse.ResponseCode, etieResponse.ResponseMessage, etieResponse.ReceiptNumber);
                    // The row stores the response code, the receipt number, the specialist user
                    // name and a 16-digit time stamp running from year to hundredths of a second.
                    // It is saved at once, so the results persist even if a later row fails.
                    dr[11] = etieResponse.ResponseCode;
                    dr[12] = etieResponse.ReceiptNumber;
                    dr[8] = ConvertHelper.SLogin.Username;
                    dr[10] = DateTime.Now.ToString("yyyyMMddHHmmssff");
                    ConvertHelper.DBClients.SaveToDisk();
                    // A receipt number longer than 10 characters counts as success, and only then
                    // is the ACK written and the XML file renamed.
                    if (etieResponse.ReceiptNumber.Length > 10)
                    {
                        GenerateACK(dr);
                        string sFilePath = XMLFile;

                        // Removing index Length-19 and then inserting at the new Length-18, which
                        // is the same index, replaces one character with A. In a 40-character
                        // path, the character at index 21 becomes A.
                        sFilePath = sFilePath.Remove(sFilePath.Length - 19, 1);
                        sFilePath = sFilePath.Insert(sFilePath.Length - 18, "A");

                        try
                        {
                            // An existing file with the target name is deleted first, because
                            // File.Move throws when the destination exists. Any error leaves the
                            // file unrenamed, and the row still counts as sent.
                            try
                            {
                                if (File.Exists(sFilePath))
                                    File.Delete(sFilePath);
                            }
                            catch { }
                            File.Move(XMLFile, sFilePath);
                        }
                        catch { }

                        return ERROR_CONTINUE;
                    }
                    // Without a long enough receipt, upload code -999 gives ERROR_STOP and any
                    // other code gives ERROR_STOP_CONTINUE.
                    if (etieResponse.ResponseCode.Equals("-999"))
                    {
                        return ERROR_STOP;
                    }
                    return ERROR_STOP_CONTINUE;
                }
                else
                {
                    etieResponse = new Response();
                    etieResponse.ReceiptNumber = "";
                    etieResponse.ResponseCode = serviceTicket.ResponseCode.ToString();
                    etieResponse.ResponseMessage = serviceTicket.ResponseMessage;
                    if (serviceTicket.ResponseCode == -999)
                    {
                        return ERROR_STOP;
                    }
                    return ERROR_LOGIN;
                }
            }
            else
            {
                etieResponse = new Response();
                etieResponse.ReceiptNumber = "";
                etieResponse.ResponseCode = "-997";
                etieResponse.ResponseMessage = "Unable to establish connection.";
                return ERROR_STOP;
            }
        }

        /// <summary>
        /// Fills the three placeholders in cfg.AckTemplate with column 0, the current local time
        /// with its UTC offset and the receipt number from column 12. It writes the result into
        /// AckFolder, overwriting any file of the same name, and ignores any error.
        /// </summary>
        private void GenerateACK(DataRow dr)
        {
            try
            {
                String sConfirmationNumber, sEIN_ID, sEPOSTMARK_ID;
                sConfirmationNumber = dr[12].ToString();
                sEIN_ID = dr[0].ToString();

                DateTime now = System.DateTime.Now;
                sEPOSTMARK_ID = now.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'sszzz");


                String sAckTemplate = ConvertHelper.cfg.AckTemplate;
                sAckTemplate = sAckTemplate.Replace("{{[EIN_ID_0xPREF]}}", sEIN_ID);
                sAckTemplate = sAckTemplate.Replace("{{[EPOSTMARK_ID_0xPREF]}}", sEPOSTMARK_ID);
                sAckTemplate = sAckTemplate.Replace("{{[CONFNO_ID_0xPREF]}}", sConfirmationNumber);

                StreamWriter sw;
                sw = File.CreateText(System.IO.Path.Combine(ConvertHelper.cfg.AckFolder, "38U" + sEIN_ID + "PR.ACK"));
                sw.Write(sAckTemplate);
                sw.Close();
            }
            catch
            {
            }
        }
        
    }
}
