/*
 * Uploads files and sends queued share mails, and reads or writes per-user settings under the
 * registry. uploadFile passes a fresh temp buffer path to uploadFile_O and turns its status into
 * an uploadFile_Return, deleting the buffer afterwards. processBigPacker walks the subkeys of the
 * BigPacker Outbox key and, for each finished entry whose info file has no url yet, requests share
 * codes, builds a link and queues mails. Most of the other methods open one key through
 * Reg_GetCurrentUser and GetRealProductCurrentUserRegPath, read or set one value and close the key
 * before returning.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Text;
using Obsaza.Utility;
using Microsoft.Win32;
using System.Security.Cryptography;
using log4net;
using System.Xml;
using System.Web;

namespace RalvoRio.Lorravel
{
	partial class BulkProcess
	{
		#region private fuction
		/// <summary>
		/// Removes the upload transaction subkey named by the cleaned path plus hashValue; any
		/// failure, including a subkey that does not exist, is ignored.
		/// </summary>
		private void ClearTransID(string filePath, string hashValue)
		{
			try
			{
				// Separators become underscores so the path forms a single subkey name, for
				// example "C:\a\b.txt" gives "C:_a_b.txt"; hashValue is appended after the cut to
				// 100 characters, so the final name can be longer.
				filePath = filePath.Replace("\\", "_").Replace(System.IO.Path.DirectorySeparatorChar, '_');
				if (filePath.Length > 100)
					filePath = filePath.Substring(0, 100);

				RegistryKey regKey = null;
				RegistryKey regKey2 = null;
				regKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\UploadTransaction"));
				regKey.DeleteSubKeyTree(filePath + hashValue);
				regKey.Close();
				regKey = null;
			}
			catch
			{
			}
		}


		/// <summary>
		/// Returns true when the check is off, when the path has no dot after its first character,
		/// or when an exception occurs. A non-empty blacklist is used before the whitelist, and
		/// with both lists empty the result stays false.
		/// </summary>
		private bool Is_UploadableFileExtension(string filepath)
		{
			bool result = false;
			try
			{

				if (UploadableFileExtension_ON)
				{

					if (filepath.IndexOf(".") > 0)
					{
						string files_ext = "";
						files_ext = filepath.Substring(filepath.LastIndexOf(".") + 1).ToLower();
						// Wrapping the extension in commas matches whole list entries only: "doc"
						// becomes ",doc,", which is found in ",exe,doc," but not in ",docx,".
						files_ext = "," + files_ext + ",";

						if (!string.IsNullOrEmpty(this.UploadableFileExtension_BlackList))
						{
							result = true;
							if (("," + this.UploadableFileExtension_BlackList + ",").ToLower().IndexOf(files_ext) >= 0)
							{
								result = false;
							}
						}
						else if (!string.IsNullOrEmpty(this.UploadableFileExtension_WhiteList))
						{
							result = false;
							if (("," + this.UploadableFileExtension_WhiteList + ",").ToLower().IndexOf(files_ext) >= 0)
							{
								result = true;
							}
						}


					}
					else
					{
						result = true;
					}
				}

				else
				{
					result = true;
				}

			}
			catch (Exception)
			{
				result = true;
			}

			return result;
		}
		#endregion

		/// <summary>
		/// Status 0 adds an "OK" history entry, -1000 is reported as success with status 0 and no
		/// history entry, other statuses are failures, and an exception gives -999.
		/// </summary>
		public uploadFile_Return uploadFile(string fileFullPath, string parentFolderID, bool isBackup, bool computeStat, bool lastFile, bool isTriggered)
		{
			uploadFile_Return result;

			result = new uploadFile_Return();

			// A new GUID per call keeps repeated or parallel uploads from sharing one buffer file.
			string localUploadTemp = uploadTempPath + "\\" + (System.Guid.NewGuid()).ToString() + ".buffer";
			try
			{

				result.Status = uploadFile_O(fileFullPath, parentFolderID, isBackup, computeStat, lastFile, isTriggered, localUploadTemp);

				if (result.Status == 0)
				{
					addHistory("upload:" + fileFullPath, "OK", isBackup);
					result.UpoadOK = true;
				}
				else if (result.Status == -1000)
				{
					result.Status = 0;
					result.UpoadOK = true;
				}
				else
				{
					result.UpoadOK = false;
				}

			}
			catch
			{
				result.Status = -999;
				result.UpoadOK = false;
			}

			// The buffer is deleted on success and failure alike; a delete error is ignored.
			try
			{
				System.IO.File.Delete(localUploadTemp);
			}
			catch
			{ }

			return result;

		}

		/// <summary>
		/// ComputerNickname under BackupSetting wins when it is set; a missing value or any
		/// registry error falls back to Environment.MachineName.
		/// </summary>
		private string getMachineName()
		{
			try
			{
				RegistryKey regKey = null;
				regKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));

				string value;
				value = (string)regKey.GetValue("ComputerNickname");
				regKey.Close();
				regKey = null;
				if (value == null) return System.Environment.MachineName; else return value;
			}
			catch
			{
				return System.Environment.MachineName;
			}
		}

		private void setClientUnrecoverableFile(string fileID, bool isBackup, string inUserId)
		{
			try
			{
				string url;

				// The request goes out under inUserId only when it is given and differs from
				// userID; otherwise it uses userID.
				if (string.IsNullOrEmpty(inUserId) || inUserId == userID)
				{
					url = "<setclientunrecoverablefiles><token>" + tokenString + "</token><userid>" + userID + "</userid><fileid>" + fileID + "</fileid></setclientunrecoverablefiles>";
				}
				else
				{
					url = "<setclientunrecoverablefiles><token>" + tokenString + "</token><userid>" + inUserId + "</userid><fileid>" + fileID + "</fileid></setclientunrecoverablefiles>";

				}
				string response = postData(SURL1.infoRelayURL + "/file/setclientunrecoverablefiles/", url, isBackup);


				foreach (string strFile in lostFileList)
				{
					if (strFile == fileID)
						lostFileList.Remove(fileID);
				}
			}
			catch { }
		}

		/// <summary>
		/// Entries are handled one at a time and an exception skips to the next entry. An empty
		/// FOLDER_ID or FILE_ID returns from the whole method, so the remaining entries wait for a
		/// later call.
		/// </summary>
		public void processBigPacker()
		{
			XmlDocument xmlDoc;
			XmlNodeList xnl;
			string messageFile = "";

			RegistryKey regKey = null;
			regKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BigPacker\\Outbox"));

			string[] subKey = new string[0];
			subKey = regKey.GetSubKeyNames();
			regKey.Close();
			regKey = null;

			for (int i = 0; i < subKey.Length; i++)
			{
				string path = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\WebStorage\\" + userID + "\\BigPacker\\" + subKey[i];

				// Only entries whose folder is marked "1" in PRESENTATION are sent.
				if (getMirrorValue("PRESENTATION", path) == "1")
				{
					try
					{
						messageFile = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\WebStorage\\" + userID + "\\BigPacker\\" + subKey[i] + ".info";

						xmlDoc = new XmlDocument();
						// A null XmlResolver keeps external DTDs and entities from being resolved
						// while the file loads.
						xmlDoc.XmlResolver = null;
						xmlDoc.Load(messageFile);

						xnl = xmlDoc.SelectNodes("message");
						string strSender = xnl[0].SelectNodes("sender")[0].InnerText;
						string strTitle = xnl[0].SelectNodes("subject")[0].InnerText;
						string strReceiver = xnl[0].SelectNodes("recipient")[0].InnerText;
						string strBody = xnl[0].SelectNodes("body")[0].InnerText;
						string strPass = xnl[0].SelectNodes("password")[0].InnerText;
						string bigpackerURI = xnl[0].SelectNodes("url")[0].InnerText;
						string idInfo = "";

						// A non-empty url means the entry was already sent or marked "FAIL", so it
						// is left alone.
						if (bigpackerURI == "")
						{

							string context = "<password>" + strPass + "</password>";
							// The password element is sent only when the message has a password.
							if (strPass == "")
								context = "";

							string strFolderId = getMirrorValue("FOLDER_ID", Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\WebStorage\\" + userID + "\\BigPacker\\" + subKey[i] + "\\BigPackerData");
							string strFileId = getMirrorValue("FILE_ID", messageFile);

							if (strFolderId == "") return;
							if (strFileId == "") return;

							// Entrytype 1 asks for the file id and entrytype 0 asks for the folder
							// id; only the folder reply is parsed for the uri.
							string xmlData4 = "<getsharecode><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid><entrytype>1</entrytype><entryid>" + strFileId + "</entryid>" + context + "<actiontype>0</actiontype></getsharecode>";
							string response4 = postData(SURL1.infoRelayURL + "/fsentry/getsharecode/", xmlData4, true);

							string xmlData2 = "<getsharecode><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid><entrytype>0</entrytype><entryid>" + strFolderId + "</entryid>" + context + "<actiontype>0</actiontype></getsharecode>";
							string response2 = postData(SURL1.infoRelayURL + "/fsentry/getsharecode/", xmlData2, true);

							XmlDocument xmlDoc2 = new XmlDocument();
							xmlDoc2.XmlResolver = null;
							xmlDoc2.LoadXml(response2);

							// Success is detected by finding the "<status>0</status>" substring. A
							// failure writes "FAIL" into url and saves the info file, which keeps
							// later calls from retrying this entry.
							if (response2.IndexOf("<status>0</status>") == -1)
							{
								xnl[0].SelectNodes("url")[0].InnerText = "FAIL";
								System.IO.StreamWriter sw = new System.IO.StreamWriter(messageFile, false);
								sw.Write(xmlDoc.InnerXml);
								sw.Close();

								return;
							}

							XmlNodeList xnl2 = xmlDoc2.SelectNodes("getsharecode");
							string bigpackerUri = xnl2[0].SelectNodes("uri")[0].InnerText;
							string bigpackerIsPasswordNeeded = xnl2[0].SelectNodes("ispasswordneeded")[0].InnerText;
							// The server flag is turned into a password to compare: "0" becomes
							// "", and anything else becomes strPass when one is set. For example,
							// a server reply of 1 with no local password keeps "1", which differs
							// from "", so the share code is requested again.
							if (bigpackerIsPasswordNeeded == "0")
								bigpackerIsPasswordNeeded = "";
							else
							{
								if (strPass != "")
									bigpackerIsPasswordNeeded = strPass;
							}
							if (strPass != bigpackerIsPasswordNeeded)
							{
								// Actiontype 2 repeats the folder request with the current
								// password context, and its uri replaces the earlier one.
								xmlData2 = "<getsharecode><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid><entrytype>0</entrytype><entryid>" + strFolderId + "</entryid>" + context + "<actiontype>2</actiontype></getsharecode>";
								response2 = postData(SURL1.infoRelayURL + "/fsentry/getsharecode/", xmlData2, true);

								xmlDoc2 = new XmlDocument();
								xmlDoc2.XmlResolver = null;
								xmlDoc2.LoadXml(response2);

								if (response2.IndexOf("<status>0</status>") == -1)
								{
									xnl[0].SelectNodes("url")[0].InnerText = "FAIL";
									System.IO.StreamWriter sw = new System.IO.StreamWriter(messageFile, false);
									sw.Write(xmlDoc.InnerXml);
									sw.Close();

									return;
								}

								xnl2 = xmlDoc2.SelectNodes("getsharecode");
								bigpackerUri = xnl2[0].SelectNodes("uri")[0].InnerText;
							}

							// The short-link prefix is removed from the uri, and the rest plus the
							// FILE_ID of the info file become query parameters of the portal link.
							bigpackerUri = "http://www.storage-portal.example/navigate/bigpacker/?u=" + bigpackerUri.Replace("http://short-link.example/", "") + "&fid=" + getMirrorValue("FILE_ID", messageFile);

							UTF8Encoding enc = new UTF8Encoding();

							byte[] key;
							// The key depends on GetSID: its false form is checked first, then its
							// true form against two values, with a final default.
							if (GetSID(false) == "10001")
							{
								key = System.Convert.FromBase64String("DES3_KEY_PLACEHOLDER_1");
							}
							else if (GetSID(true) == "10010")
							{
								key = System.Convert.FromBase64String("DES3_KEY_PLACEHOLDER_2");
							}
							else if (GetSID(true) == "54591413")
							{
								key = System.Convert.FromBase64String("DES3_KEY_PLACEHOLDER_3");
							}
							else
							{
								key = System.Convert.FromBase64String("DES3_KEY_PLACEHOLDER_4");
							}

							byte[] vector = { 1, 2, 3, 4, 5, 6, 7, 8 };
							// The lowercased user password is encrypted as UTF-8 and sent as
							// symmetrypwd in base64 with every enqueue request.
							byte[] inputByteArray = enc.GetBytes(userPassword.ToLower());

							byte[] encryptedData = Des3.Des3EncodeECB(key, vector, inputByteArray);
							string symmetryPassword = Convert.ToBase64String(encryptedData);


							xnl[0].SelectNodes("url")[0].InnerText = bigpackerUri;
							xnl[0].SelectNodes("idinfo")[0].InnerText = idInfo;
							// The parent is the FOLDER_ID stored for the directory that holds the
							// info file.
							xnl[0].SelectNodes("parent")[0].InnerText = getMirrorValue("FOLDER_ID", System.IO.Path.GetDirectoryName(messageFile));

							string sendParameters = "";
							//--- 收件者有多位
							string[] recipients = strReceiver.Split(',');

							// At most the first five names are joined with ", ". "..." is added
							// when there are five or more files, so exactly five files gives five
							// names followed by "...".
							string[] files = System.IO.Directory.GetFiles(path + "\\BigPackerData");
							string files_names = "";
							for (int j = 0; j < files.Length; j++)
							{
								if (files_names == "")
									files_names = System.IO.Path.GetFileName(files[j]);
								else
									files_names = files_names + ", " + System.IO.Path.GetFileName(files[j]);

								if (j == 4) break;
							}

							if (files.Length >= 5) files_names = files_names + "...";
							string fileDataStr = "";
							for (int j = 0; j < files.Length; j++)
							{

								// Every file, not only the first five, goes into the files element
								// with its base64 name, stored FILE_ID and size.
								fileDataStr = fileDataStr + "<file><name>" + Obsaza.Utility.SimpleBase64.Encode(System.IO.Path.GetFileName(files[j])) + "</name><id>" + getMirrorValue("FILE_ID", files[j]) + "</id><size>" + getFileSize(files[j]) + "</size></file>";

							}
							xnl[0].SelectNodes("files")[0].InnerXml = fileDataStr;

							// One type 48 mail goes to each comma-separated recipient, with rid
							// numbered from 1. The static Folder counters are reset before each
							// Count and Size call.
							for (int j = 0; j < recipients.Length; j++)
							{
								Folder.fileList = "";
								Folder.sizeInBytes = 0;
								Folder.totalCount = 0;

								sendParameters = String.Concat("l=", userLanguage, "&t=48&se=", strSender, "&fc=", Folder.Count(path + "\\BigPackerData", true), "&fn=*b64*", Obsaza.Utility.SimpleBase64.Encode(files_names), "&fs=", SizeStrFromLength(Convert.ToInt64(Folder.Size(path + "\\BigPackerData", true))), "&fd=*b64*", Obsaza.Utility.SimpleBase64.Encode(bigpackerUri + "&rid=" + (j + 1).ToString()), "&esj=", Obsaza.Utility.SimpleBase64.Decode(strTitle), "&msg=*b64*", strBody);
								// The parameters sit inside XML element text, so "&" becomes
								// "&amp;"; for example "l=en&t=48" becomes "l=en&amp;t=48".
								sendParameters = sendParameters.Replace("&", "&amp;");

								string xmlData3 = "<?xml version=\"1.0\" encoding=\"utf-8\"?><enqueuemail><userid>" + userID + "</userid><symmetrypwd>" + symmetryPassword + "</symmetrypwd><serviceid>1</serviceid><sender>" + strSender + "</sender><receiver>" + recipients[j] + "</receiver><type>48</type><parameters>" + sendParameters + "</parameters></enqueuemail>";
								string response3 = postData(servicePortalURL + "/util/enqueuemail/", xmlData3, true);
								// A failure for any recipient marks the entry "FAIL", shows the
								// MSG2 bubble and stops, even though the mails to earlier
								// recipients are already queued.
								if (response3.IndexOf("<status>0</status>") == -1)
								{
									xnl[0].SelectNodes("url")[0].InnerText = "FAIL";
									sendBubbleMessage(MSG2.Replace("%value1%", Obsaza.Utility.SimpleBase64.Decode(strTitle)));
									System.IO.StreamWriter sw = new System.IO.StreamWriter(messageFile, false);
									sw.Write(xmlDoc.InnerXml);
									sw.Close();

									return;
								}

								XmlDocument xmlDoc3 = new XmlDocument();
								xmlDoc3.XmlResolver = null;
								xmlDoc3.LoadXml(response3);
								XmlNodeList xnl3 = xmlDoc3.SelectNodes("enqueuemail");

							}

							Folder.fileList = "";
							Folder.sizeInBytes = 0;
							Folder.totalCount = 0;
							// A type 49 mail with the whole receiver list and rid=0 is then queued
							// to the sender.
							sendParameters = "l=" + userLanguage + "&t=49&es=" + strReceiver + "&sj=" + Obsaza.Utility.SimpleBase64.Decode(strTitle) + "&fl=*b64*" + Obsaza.Utility.SimpleBase64.Encode(files_names) + "&fs=" + SizeStrFromLength(Convert.ToInt64(Folder.Size(path + "\\BigPackerData", true))) + "&fd=*b64*" + Obsaza.Utility.SimpleBase64.Encode(bigpackerUri + "&rid=0") + "&msg=*b64*" + strBody;
							sendParameters = sendParameters.Replace("&", "&amp;");

							xmlData2 = "<?xml version=\"1.0\" encoding=\"utf-8\"?><enqueuemail><userid>" + userID + "</userid><symmetrypwd>" + symmetryPassword + "</symmetrypwd><serviceid>1</serviceid><sender>" + strSender + "</sender><receiver>" + strSender + "</receiver><type>49</type><parameters>" + sendParameters + "</parameters></enqueuemail>";
							response2 = postData(servicePortalURL + "/util/enqueuemail/", xmlData2, true);
							if (response2.IndexOf("<status>0</status>") == -1)
							{
								xnl[0].SelectNodes("url")[0].InnerText = "FAIL";
								sendBubbleMessage(MSG2.Replace("%value1%", Obsaza.Utility.SimpleBase64.Decode(strTitle)));
								System.IO.StreamWriter sw = new System.IO.StreamWriter(messageFile, false);
								sw.Write(xmlDoc.InnerXml);
								sw.Close();

								return;
							}

							// The outbox key is removed only after every mail is queued. The info
							// file is then saved with the new url, and that url is what keeps the
							// entry from being sent again.
							deleteBigPackerOutbox(subKey[i]);

							//update message file
							System.IO.StreamWriter sw2 = new System.IO.StreamWriter(messageFile, false);
							sw2.Write(xmlDoc.InnerXml);
							sw2.Close();
							//update message file


							sendBubbleMessage(MSG1.Replace("%value1%", Obsaza.Utility.SimpleBase64.Decode(strTitle)));
						}
					}
					catch
					{
						continue;
					}
				}
			}
		}

		/// <summary>
		/// Units step by 1000 and "#,0" rounds to a whole number: 1,234,567 gives "1 MB", 5000
		/// gives "5 KB", and exactly 1000 gives "1000 Byte".
		/// </summary>
		public string SizeStrFromLength(long length)
		{
			float rt;
			rt = length;
			if (length > 1000000)
			{
				return string.Format("{0:#,0}", rt / 1000000) + " MB";
			}
			else if (length > 1000)
			{
				return string.Format("{0:#,0}", rt / 1000) + " KB";
			}
			else
			{
				return Convert.ToString(length) + " Byte";
			}
		}

		/// <summary>
		/// The whole subkey tree for the message id is deleted; errors, such as a missing key, are
		/// ignored.
		/// </summary>
		private void deleteBigPackerOutbox(string messageID)
		{
			try
			{
				RegistryKey regKey = null;
				regKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BigPacker\\Outbox\\"));
				regKey.DeleteSubKeyTree(messageID);
				regKey.Close();
				regKey = null;
			}
			catch (Exception) { }
		}

		/// <summary>
		/// The flag is stored as the string "1" or "0"; the two setters below follow the same
		/// pattern for OldAWSEnable and AWSEnable, and errors are ignored.
		/// </summary>
		private void setRealBackEnable(bool enabled)
		{
			try
			{
				RegistryKey regKey = null;
				regKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));
				if (!enabled)
					regKey.SetValue("BackupEnable", "0");
				else
					regKey.SetValue("BackupEnable", "1");

				regKey.Close();
				regKey = null;
			}
			catch { }
		}

		private void setOldAWSServiceEnable(bool enabled)
		{
			try
			{
				RegistryKey regKey = null;
				regKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));
				if (!enabled)
					regKey.SetValue("OldAWSEnable", "0");
				else
					regKey.SetValue("OldAWSEnable", "1");

				regKey.Close();
				regKey = null;
			}
			catch { }
		}

		private void setBackupEnable(bool enabled)
		{
			try
			{
				RegistryKey regKey = null;
				regKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));
				if (!enabled)
					regKey.SetValue("AWSEnable", "0");
				else
					regKey.SetValue("AWSEnable", "1");

				regKey.Close();
				regKey = null;
			}
			catch { }
		}

		/// <summary>
		/// True only for the string "1"; a missing value or a registry error gives false.
		/// </summary>
		private bool getRealBackEnable()
		{
			bool result = false;

			try
			{
				RegistryKey regKey = null;
				regKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));
				string value;
				value = (string)regKey.GetValue("BackupEnable");
				if (value != null)
				{
					if (value == "1") result = true;
				}
				regKey.Close();
				regKey = null;
			}
			catch { }

			return result;
		}

		/// <summary>
		/// Returns the raw string, which is null when the value is absent and "" when the read
		/// throws (the error is logged).
		/// </summary>
		private string getBackupEnable()
		{
			string result = "";

			RegistryKey regKey = null;
			try
			{
				regKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));
				result = (string)regKey.GetValue("AWSEnable");
				regKey.Close();
			}
			catch (Exception ex)
			{
				debugLog("Error", "getBackupEnable error " + ex.Message);
			}
			regKey = null;

			return result;
		}

		/// <summary>
		/// There is no try block here, so registry errors reach the caller; a missing value returns
		/// null. The two readers below behave the same way.
		/// </summary>
		private string getOldAWSEnablee()
		{
			string result;

			RegistryKey regKey = null;
			regKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));
			result = (string)regKey.GetValue("OldAWSEnable");
			regKey.Close();
			regKey = null;

			return result;
		}

		private string getBackupSettingValue(string name)
		{
			string result;

			RegistryKey regKey = null;
			regKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));
			result = (string)regKey.GetValue(name);
			regKey.Close();
			regKey = null;

			return result;
		}

		private string getBackupFirstRun()
		{
			string result;

			RegistryKey regKey = null;
			regKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\Stat"));
			result = (string)regKey.GetValue("BackupFirstRun");
			regKey.Close();
			regKey = null;

			return result;
		}
		#region private funciton

		/// <summary>
		/// Any error, such as a missing file, is logged and returns 0, so it cannot be told apart
		/// from an empty file.
		/// </summary>
		private long getFileSize(string path)
		{
			try
			{
				long result;
				System.IO.FileInfo fi;

				fi = new System.IO.FileInfo(path);
				result = fi.Length;
				fi = null;
				return result;
			}
			catch (Exception ex)
			{
				debugLog("ERROR", "getFileSize error:" + path + "==" + ex.Message);
				return 0;
			}
		}
		#endregion private function
	}
}
