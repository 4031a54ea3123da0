namespace RENVATEC.Data
{
    using System;
    using System.Globalization;
    using System.IO;
    using System.Net;
    using System.Text;
    using System.Xml;

    /// <summary>
    /// This class is responsible to upload file to the server.
    /// </summary>
    public class SPFFilesProcessor
    {
        /// <summary>
        /// A static instance of this class.
        /// </summary>
        private static SPFFilesProcessor _obj;

        /// <summary>
        /// Gets an instance of this class.
        /// </summary>
        public static SPFFilesProcessor Obj
        {
            get
            {
                if (_obj == null)
                {
                    // Created lazily without locking, so two threads reading first at the same
                    // time can each build an instance.
                    _obj = new SPFFilesProcessor();
                }

                return _obj;
            }
        }

        /// <summary>
        /// Upload file to the vault server.
        /// </summary>
        /// <param name="server">Vault host server name.</param>
        /// <param name="siteName">Vault site name.</param>
        /// <param name="fileInfo">The file to upload.</param>
        /// <param name="fileGUIDName">This file's name on the server.</param>
        /// <param name="fileGUIDNameToDelete">Deletes the file on server, if provided.</param>
        public void UploadFileToSPFVault(string server, string siteName, FileInfo fileInfo, string fileGUIDName, string fileGUIDNameToDelete)
        {
            try
            {
                if (!this.IsServerAndSiteValid(server, siteName))
                {
                    // IsServerAndSiteValid throws rather than returning false on failure, so this
                    // return is reached only if it ever returns false.
                    return;
                }

                // Construct the vault URL.
                string uploadURL = this.ConstructUploadToVaultURL(server, siteName);

                // Make sure the file is not in use.
                if (this.IsFileInUse(fileInfo.FullName))
                {
                    // The current time is appended to the message straight after the closing
                    // quote, with no separator.
                    throw new Exception(string.Format("File \"{0}\" is in use", fileInfo.Name) + DateTime.Now);
                }

                this.UploadPictureFile(uploadURL, fileInfo.FullName, fileGUIDName, fileGUIDNameToDelete);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Upload the file to the server.
        /// </summary>
        /// <param name="uploadURL">Upload URL.</param>
        /// <param name="fileFullName">Upload file full name.</param>
        /// <param name="fileGUIDName">This file's name on the server.</param>
        /// <param name="fileGUIDNameToDelete">Deletes the file on server, if provided.</param>
        /// <param name="uploadTimeout">Upload timeout. </param>
        private void UploadPictureFile(string uploadURL, string fileFullName, string fileGUIDName, string fileGUIDNameToDelete, int uploadTimeout = 60 * 1000)
        {
            if (!File.Exists(fileFullName))
            {
                throw new Exception("File not found " + fileFullName);
            }

            FileInfo info = new FileInfo(fileFullName);
            try
            {
                // First of all, let's check we can access the upload URL
                HttpWebRequest request = (System.Net.HttpWebRequest)System.Net.WebRequest.Create(uploadURL);
                WebProxy proxy = new WebProxy();
                // The default proxy replaces the one just created, and the global proxy selection
                // is also set, which affects other requests in the process.
                proxy = WebProxy.GetDefaultProxy();
                proxy.BypassProxyOnLocal = true;
                proxy.UseDefaultCredentials = true;

                System.Net.GlobalProxySelection.Select = proxy;

                request.Proxy = proxy;
                request.Credentials = CredentialCache.DefaultCredentials;
                request.UnsafeAuthenticatedConnectionSharing = true;
                request.UserAgent = "Upload Test";
                // A HEAD request first checks the upload URL is reachable; a failure here surfaces
                // as a WebException before any data is sent.
                request.Method = "HEAD";

                // A timeout of zero keeps the request's default timeout instead of setting zero.
                if (uploadTimeout != 0)
                {
                    request.Timeout = uploadTimeout;
                }

                WebResponse response = request.GetResponse();
                response.Close();

                // Build request.
                string boundary = "----------" + DateTime.Now.Ticks.ToString("x", NumberFormatInfo.InvariantInfo);
                byte[] endBoundaryBinary = Encoding.ASCII.GetBytes("\r\n--" + boundary + "--\r\n");

                // Build the first, boundary chunk for the post data.
                StringBuilder postData = new StringBuilder();
                postData.Append("--");
                postData.Append(boundary);
                postData.Append("\r\n");
                postData.Append("Content-Disposition: form-data; ");
                postData.Append("name=\"file\"; ");
                postData.Append("filename=\"" + info.Name + "\"");
                postData.Append("\r\n");
                postData.Append("Content-Type: ");
                postData.Append("application/octet-stream");
                postData.Append("\r\n");
                postData.Append("\r\n");

                // The part header is encoded as UTF-8 so a non-ASCII file name still goes through;
                // the end boundary is pure ASCII, so either encoding matches there.
                byte[] postBuffer = System.Text.Encoding.UTF8.GetBytes(postData.ToString());

                // A new request object is needed because a request that already has a response
                // cannot be sent again.
                request = (HttpWebRequest)WebRequest.Create(uploadURL);

                request.Headers.Add("RENVATECFileType", "Pictures");

                // File name on server 
                request.Headers.Add("GUIDPictureFile", fileGUIDName);

                // Delete current picture file that associate the provided GUIDName on server.
                // It's used when the user change the picture file.
                if (!string.IsNullOrEmpty(fileGUIDNameToDelete))
                {
                    request.Headers.Add("GUIDPictureFileToDelete", fileGUIDNameToDelete);
                }

                if (uploadTimeout != 0)
                {
                    request.Timeout = uploadTimeout;
                }

                // Set the proxy object.
                request.Proxy = proxy;
                request.Credentials = CredentialCache.DefaultCredentials;
                request.UnsafeAuthenticatedConnectionSharing = true;

                // Note we specify "multipart/form-data" for our content.
                request.ContentType = "multipart/form-data; boundary=" + boundary;
                request.Method = "POST";
                // Buffering is off and chunked sending is on, so the file is streamed rather than
                // held in memory.
                request.AllowWriteStreamBuffering = false;
                request.SendChunked = true;

                // Calculate the total content size of the file to send.
                long length = postBuffer.Length + info.Length + endBoundaryBinary.Length;
                request.ContentLength = length;

                // Get request stream
                using (Stream requestStream = request.GetRequestStream())
                {
                    // Write the first part of the post buffer in the request stream.
                    requestStream.Write(postBuffer, 0, postBuffer.Length);

                    // Write the bytes of the file in the request stream.
                    using (FileStream fstream = new FileStream(info.FullName, FileMode.Open, FileAccess.Read))
                    {
                        // The file length is converted to int, so a file over int.MaxValue bytes
                        // throws here.
                        int fileLength = Convert.ToInt32(fstream.Length);
                        int bytesRead = 0;
                        byte[] buffer = new byte[4096 + 1];

                        while (fileLength > 0)
                        {
                            // Keep reading while we don't have reached the end of the file
                            if (fileLength > 4096)
                            {
                                // Reads are at most 4097 bytes, and the last read is sized to the
                                // bytes left; the loop ends once every byte is written.
                                buffer = new byte[4096 + 1];
                            }
                            else
                            {
                                buffer = new byte[fileLength];
                            }

                            // Read from file
                            bytesRead = fstream.Read(buffer, 0, buffer.Length);

                            // Write
                            requestStream.Write(buffer, 0, bytesRead);
                            // The count drops by what was actually read, so short reads just cause
                            // another pass.
                            fileLength -= bytesRead;
                        }
                    }

                    // Write the bytes of the rest of the post buffer (in bytes) to the request stream.
                    requestStream.Write(endBoundaryBinary, 0, endBoundaryBinary.Length);
                }

                // Get the response
                HttpWebResponse responseRequest = (HttpWebResponse)request.GetResponse();
                string pathPictureFile = string.Empty;

                // When the file is uploaded, the Breeze will return, in XML, 
                // the location of the file on the server ASA the "File is Uploaded" message.
                string responseData = new StreamReader(responseRequest.GetResponseStream(), System.Text.Encoding.UTF8).ReadToEnd();

                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.XmlResolver = null;
                // XmlResolver is null so the reply cannot make the parser fetch external
                // resources.
                xmlDoc.LoadXml(responseData);

                if (xmlDoc != null)
                {
                    // The reply must contain Reply/Success; if the node is missing this throws a
                    // NullReferenceException.
                    if (xmlDoc.SelectSingleNode("Reply/Success").InnerText.ToUpper().Equals("FALSE"))
                    {
                        // A false reply with no ERROR element passes without an exception.
                        if (xmlDoc.GetElementsByTagName("ERROR").Count > 0)
                        {
                            Exception ex = new Exception("File upload failed.");
                            throw new Exception(xmlDoc.GetElementsByTagName("ERROR").Item(0).InnerText.ToString(), ex);
                        }
                    }
                    else
                    {
                        // The file path from the reply is read but not returned to the caller.
                        pathPictureFile = xmlDoc.SelectSingleNode("Reply/FilePath").InnerText;
                    }
                }

                responseRequest.Close();
                request = null;
            }
            catch (WebException webex)
            {
                WebExceptionStatus s = webex.Status;
                // Both branches throw the same message, and the WebException is not kept as the
                // inner exception.
                if (webex.Message.Contains("(404) Not Found"))
                {
                    Exception ex = new Exception("File upload failed", webex);
                    throw new Exception("Web Exception Status: " + s.ToString());
                }
                else
                {
                    throw new Exception("Web Exception Status: " + s.ToString());
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Construct the Upload URL.
        /// </summary>
        /// <param name="server">Breeze server host name.</param>
        /// <param name="siteName">Breeze site name.</param>
        /// <returns>Return the upload URL.</returns>
        private string ConstructUploadToVaultURL(string server, string siteName)
        {
            StringBuilder uploadUrl = new StringBuilder();
            uploadUrl.Append("http://" + server);
            uploadUrl.Append("/");
            uploadUrl.Append(siteName);
            uploadUrl.Append("/");
            uploadUrl.Append("RENVATECUpload.aspx");

            return uploadUrl.ToString();
        }

        /// <summary>
        /// Check if the file is in use.
        /// </summary>
        /// <param name="fileName">GUID file name.</param>
        /// <returns>Return whether the file is in use.</returns>
        private bool IsFileInUse(string fileName)
        {
            // If the file can be opened for exclusive access it means that the file
            // is no longer locked by another process.

            if (!File.Exists(fileName))
            {
                // A missing file is reported as not in use; the upload step then throws file not
                // found.
                return false;
            }

            bool fileInUse = true;
            FileStream fs = null;

            try
            {
                // Opening with FileShare.None fails when any other handle is open, and the empty
                // catch then leaves fileInUse true.
                fs = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.None);
                fileInUse = !fs.CanRead;
            }
            catch
            {
            }
            finally
            {
                if (fs != null)
                {
                    fs.Close();
                }
            }

            return fileInUse;
        }

        /// <summary>
        /// Check if the server and site name are valid.
        /// </summary>
        /// <param name="server">Server name.</param>
        /// <param name="siteName">Site name.</param>
        /// <returns>Return whether the server and site name are valid.</returns>
        private bool IsServerAndSiteValid(string server, string siteName)
        {
            try
            {
                if (string.IsNullOrEmpty(server))
                {
                    throw new Exception("File server host is empty.");
                }

                if (string.IsNullOrEmpty(siteName))
                {
                    throw new Exception("File site name is empty.");
                }

                // The check URL joins server and site with a double slash, unlike the upload URL,
                // which uses a single one.
                string strFile = "http://" + server + "//" + siteName;
                if (!this.IsAuthenticated(strFile))
                {
                    throw new Exception("File server host or file site name is not valid.");
                }

                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Define whether credential is OK.
        /// </summary>
        /// <param name="strURl">Connection URL to check.</param>
        /// <returns>Return true if the credentials is validate.</returns>       
        private bool IsAuthenticated(string strURl)
        {
            bool success = false;
            try
            {
                // The check allows only 2000 ms, so a slow server counts as invalid.
                int responseTime = 2000;
                System.Net.HttpWebRequest request = (System.Net.HttpWebRequest)System.Net.WebRequest.Create(strURl);
                request.Credentials = CredentialCache.DefaultCredentials;
                request.Timeout = responseTime;
                System.Net.HttpWebResponse response = (System.Net.HttpWebResponse)request.GetResponse();
                success = request.HaveResponse;
                response.Close();
                request.Abort();
                return success;
            }
            catch (Exception)
            {
                // Any failure, including an error status such as 401 or 404, returns false here.
                return success;
            }
        }
    }
}
