/*
 * Runs one mail task per launch, chosen by the first command-line argument: fetching new POP3
 * messages, downloading one message by ID, or sending through ESMTP. Arguments are positional,
 * with "|TECBlank|" standing in for a space and "Null" for an empty value. Results reach the
 * caller only through Status.txt in the folder named by the second argument; each write overwrites
 * the file, and the fetch loop also rereads it to see whether it should stop. Downloaded messages
 * are saved as .eml files named by GetMessageFilePath, and any exception is caught in Main and
 * written to Status.txt as "Error:" text.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using MailLibrary;

namespace Mailer
{
    class Program
    {
        /// <summary>
        /// Arguments 1 to 6 share one layout in every task: folder, the bool passed to the client
        /// constructor, server, port, user name and password. The remaining arguments depend on the
        /// task. A port is read with Convert.ToInt16, so a value above 32767 throws an
        /// OverflowException, which the catch below writes as an error.
        /// </summary>
        static void Main(string[] args)
        {
            List<string> StringList = new List<string>();

            try
            {
                // Returning here, before StringList is filled, keeps the catch block from indexing
                // an empty list.
                if (args.Length == 0)
                {
                    System.Windows.Forms.Application.Exit();
                    return;
                }

                foreach (string TempStr in args)
                    StringList.Add(TempStr);

                // A task name that matches no case does nothing: no status is written and Main
                // returns.
                switch (StringList[0])  //获取任务类型
                {
                    case "Free":  //无任何任务时
                        System.Windows.Forms.Application.Exit();
                        break;

                    case "FetchingEmail":
                        // The runtime splits arguments on spaces, so a folder containing spaces
                        // arrives with "|TECBlank|" in their place and is rebuilt here.
                        string fetchingFilePath = StringList[1].Replace("|TECBlank|", " ");
                        POP3 fetchingClient = new POP3(Convert.ToBoolean(StringList[2]));
                        fetchingClient.POP3Server = StringList[3];
                        fetchingClient.POP3Port = Convert.ToInt16(StringList[4]);
                        fetchingClient.MailServerUserName = StringList[5];
                        fetchingClient.MailServerPassWord = StringList[6];
                        // The "Null" placeholder becomes an empty string, which matches no ID in
                        // the search below, so every message on the server counts as new.
                        string currentMaxMessageID = StringList[7].Replace("Null", "");
                        bool mdnRequestOn = Convert.ToBoolean(StringList[8]);

                        fetchingClient.Connect();   //连接POP3服务器

                        if (!fetchingClient.IsConnected)   //如果没有连接成功
                        {
                            StreamWriter sw = File.CreateText(fetchingFilePath + @"\Status.txt");   //写状态信息文件
                            sw.WriteLine("Disconnected!");
                            sw.Close();
                            System.Windows.Forms.Application.Exit();
                            break;
                        }

                        // The search runs from the end of the list and stops at the last entry
                        // equal to the saved ID. Example: 5 IDs with no match leave
                        // lastFetchedIndex at -1, so firstNewIndex is 0 and the status line is
                        // "5;5".
                        List<string> mailIDList = fetchingClient.GetMessagesIDs();//获取MessageIDs
                        int lastFetchedIndex = mailIDList.Count - 1;//记录最大的编号

                        while (lastFetchedIndex >= 0)
                        {
                            if (mailIDList[lastFetchedIndex] == currentMaxMessageID)
                                break;
                            else
                                lastFetchedIndex--;
                        }

                        //提取恰巧上次结束标志以后的,即新的邮件的起始标志,lastFetchedIndex加1才是起始位置
                        int firstNewIndex = lastFetchedIndex + 1;
                        
                        // Status line is "total;new", e.g. 10 IDs with the previous one at index 6
                        // gives firstNewIndex 7 and writes "10;3".
                        StreamWriter sw2Index = File.CreateText(fetchingFilePath + @"\Status.txt");   //写状态信息文件
                        sw2Index.WriteLine(Convert.ToString(mailIDList.Count) + ";" + Convert.ToString(mailIDList.Count - firstNewIndex));
                        sw2Index.Close();

                        int index = firstNewIndex;
                        while (index < mailIDList.Count)
                        {
                            // The first line of Status.txt is read again before each message. This
                            // program never writes "User Terminate!" itself, so that text can only
                            // come from outside the process.
                            StreamReader sr = new StreamReader(fetchingFilePath + @"\Status.txt", System.Text.Encoding.Default);  //读取是否被用户中止
                            string str = sr.ReadLine();
                            sr.Close();
                            if (str == "User Terminate!")   //如果被用户中止
                            {
                                StreamWriter sw = File.CreateText(fetchingFilePath + @"\Status.txt");   //写状态信息文件
                                sw.WriteLine("Finished!");
                                sw.Close();
                                fetchingClient.Disconnect();
                                System.Windows.Forms.Application.Exit();
                                // This break leaves only the while loop, so the disconnect and the
                                // "Finished!" write after the loop also run.
                                break;
                            }

                            string currentMessageIDStr = mailIDList[index];
                            if (currentMessageIDStr != currentMaxMessageID)
                            {
                                byte[] result = fetchingClient.GetNewMessage(currentMessageIDStr);  //获取新邮件
                                // The message ID becomes part of the file name only after
                                // GetMessageFilePath has checked it. A rejected ID throws, stops
                                // the loop and is reported through the catch.
                                FileStream fs = new FileStream(GetMessageFilePath(fetchingFilePath, currentMessageIDStr), FileMode.Create, FileAccess.Write);   //创建文件流
                                fs.Write(result, 0, result.Length);     //写入文件
                                fs.Close();     //关闭文件流
                            }
                            index++;
                        }
                        fetchingClient.Disconnect();    //断开与POP3服务器的连接
                        StreamWriter sw1 = File.CreateText(fetchingFilePath + @"\Status.txt");   //写状态信息文件
                        sw1.WriteLine("Finished!");
                        sw1.Close();
                        System.Windows.Forms.Application.Exit();
                        break;

                    case "DownloadingEmail":
                        string downloadingFilePath = StringList[1].Replace("|TECBlank|", " ");
                        POP3 downloadingClient = new POP3(Convert.ToBoolean(StringList[2]));
                        downloadingClient.POP3Server = StringList[3];
                        downloadingClient.POP3Port = Convert.ToInt16(StringList[4]);
                        downloadingClient.MailServerUserName = StringList[5];
                        downloadingClient.MailServerPassWord = StringList[6]; 
                        // "Null" becomes an empty string here, which matches no server ID, so the
                        // not-available error below is written.
                        string dueMessageID = StringList[7].Replace("Null", "");
                        bool mdnRequestOn1 = Convert.ToBoolean(StringList[8]);
                        downloadingClient.Connect();   //连接POP3服务器

                        if (!downloadingClient.IsConnected)   //如果没有连接成功
                        {
                            StreamWriter sw = File.CreateText(downloadingFilePath + @"\Status.txt");   //写状态信息文件
                            sw.WriteLine("Disconnected!");
                            sw.Close();
                            System.Windows.Forms.Application.Exit();
                            break;
                        }

                        List<string> mailIDList1 = downloadingClient.GetMessagesIDs();//获取MessageIDs
                        int dueIndex = mailIDList1.Count - 1;//记录最大的编号
                        while (dueIndex >= 0)
                        {
                            if (mailIDList1[dueIndex] == dueMessageID)
                                break;
                            else
                                dueIndex--;
                        }

                        // -1 means the backward search reached the start of the list without
                        // finding the requested ID.
                        if (dueIndex == -1)
                        {
                            downloadingClient.Disconnect();    //断开与POP3服务器的连接
                            StreamWriter sw = File.CreateText(downloadingFilePath + @"\Status.txt");   //写状态信息文件
                            sw.WriteLine("Error: Due email is not available in the Email Server!");
                            sw.Close();
                            System.Windows.Forms.Application.Exit();
                            break;
                        }

                        // This interim status shows that the ID was found before the download
                        // itself starts.
                        StreamWriter sw3 = File.CreateText(downloadingFilePath + @"\Status.txt");   //写状态信息文件
                        sw3.WriteLine("Find the Due MessageID!");
                        sw3.Close();

                        byte[] result1 = downloadingClient.GetNewMessage(dueMessageID);  //获取新邮件
                        FileStream fs1 = new FileStream(GetMessageFilePath(downloadingFilePath, dueMessageID), FileMode.Create, FileAccess.Write);   //创建文件流
                        fs1.Write(result1, 0, result1.Length);     //写入文件
                        fs1.Close();     //关闭文件流
                        downloadingClient.Disconnect();    //断开与POP3服务器的连接
                        StreamWriter sw2 = File.CreateText(downloadingFilePath + @"\Status.txt");   //写状态信息文件
                        sw2.WriteLine("Finished!");
                        sw2.Close();
                        System.Windows.Forms.Application.Exit();

                        break;

                    case "SendingEmail":
                        string sendingFilePath = StringList[1].Replace("|TECBlank|", " ");
                        ESMTP sendingClient = new ESMTP(Convert.ToBoolean(StringList[2]));
                        sendingClient.ESMTPServer = StringList[3];
                        sendingClient.Port = Convert.ToInt16(StringList[4]);
                        sendingClient.MailServerUserName = StringList[5];
                        sendingClient.MailServerPassWord = StringList[6];

                        // Each optional header field uses "Null" for empty. Only the To, CC, BCC
                        // and Subject values also have every other "Null" substring removed.
                        if (StringList[7] != "Null")
                            sendingClient.FromName = StringList[7].Replace("|TECBlank|", " ");
                        else
                            sendingClient.FromName = "";

                        if (StringList[8] != "Null")
                            sendingClient.FromAddress = StringList[8].Replace("|TECBlank|", " ");
                        else
                            sendingClient.FromAddress = "";

                        if (StringList[9] != "Null")
                            sendingClient.ToName = StringList[9].Replace("|TECBlank|", " ");
                        else
                            sendingClient.ToName = "";

                        if (StringList[10] != "Null")
                            sendingClient.ToAddress = StringList[10].Replace("Null","").Replace("|TECBlank|", " ");
                        else
                            sendingClient.ToAddress = "";

                        if (StringList[11] != "Null")
                            sendingClient.CC = StringList[11].Replace("Null", "").Replace("|TECBlank|", " ");
                        else
                            sendingClient.CC = "";

                        if (StringList[12] != "Null")
                            sendingClient.BCC = StringList[12].Replace("Null", "").Replace("|TECBlank|", " ");
                        else
                            sendingClient.BCC = "";

                        if (StringList[13] != "Null")
                            sendingClient.Subject = StringList[13].Replace("Null", "").Replace("|TECBlank|", " ");
                        else
                            sendingClient.Subject = "";

                        sendingClient.BodyFileName = StringList[14];
                        sendingClient.HtmlFileName = StringList[15];
                        sendingClient.MailMessageID = StringList[16];
                        // MDN is always off for sending; no argument sets it.
                        sendingClient.MDNRequestOn = false;
                        // The status holds the subject after "|TECBlank|" has been turned back
                        // into spaces, because it is read back from the client.
                        StreamWriter sw4 = File.CreateText(sendingFilePath + @"\Status.txt");   //写状态信息文件
                        sw4.WriteLine("Sending:" + sendingClient.Subject);
                        sw4.Close();

                        // The body and HTML file names are used as given, not joined to the task
                        // folder, and both files are read with the system's default encoding. A
                        // missing file throws, and the error goes to Status.txt.
                        StreamReader sr2 = new StreamReader(sendingClient.BodyFileName, System.Text.Encoding.Default);  //读取email body
                        sendingClient.Body = sr2.ReadToEnd();
                        sr2.Close();

                        StreamReader sr3 = new StreamReader(sendingClient.HtmlFileName, System.Text.Encoding.Default);  //读取html body
                        sendingClient.HTMLBody = sr3.ReadToEnd();
                        sr3.Close();

                        // Attachments are one argument separated by '^'. Each name is resolved
                        // inside the task folder and is also passed as the attachment's name.
                        if (StringList[17] != "Null")  //如果有附件
                        {
                            string[] attachment = StringList[17].Split('^');
                            for (int j = 0; j < attachment.Count(); j++)
                            {
                                string fileName = attachment[j].Replace("|TECBlank|", " ");
                                sendingClient.AddAttachmentList(sendingFilePath + @"\" + fileName, fileName);
                            }
                        }
                        // Inline resources are a '^'-separated list of "fileName~id" items. Each
                        // file is resolved inside the task folder, like the attachments.
                        if (StringList[18] != "Null")
                        {
                            string[] attachment = StringList[18].Split('^');
                            for (int j = 0; j < attachment.Count(); j++)
                            {
                                // Each inline item is "fileName~id"; a missing '~' throws
                                // IndexOutOfRange, which is reported as an error. The id gets the
                                // "RENRONIX_" prefix, so the HTML must refer to it with that
                                // prefix.
                                string[] item = attachment[j].Split('~');
                                string fileName = item[0].Replace("|TECBlank|", " ");
                                string resId = "RENRONIX_" + item[1].Replace("|TECBlank|", " ");
                                sendingClient.AddInlineResList(sendingFilePath + @"\" + fileName, fileName, resId);
                            }
                        }
                        // "Sent!" is written only if Send returns. If it throws, the catch
                        // replaces the "Sending:" status with the error text.
                        sendingClient.Send();      //发信执行
                        StreamWriter sw5 = File.CreateText(sendingFilePath + @"\Status.txt");   //写状态信息文件
                        sw5.WriteLine("Sent!");
                        sw5.Close();
                        System.Windows.Forms.Application.Exit();
                        break;
                }

            }
            catch (Exception e)
            {
                // Writes to args[1] with "|TECBlank|" turned back into spaces, as each task does.
                // If there is no args[1], this line throws again and the exception is not caught.
                StreamWriter sw4 = File.CreateText(StringList[1].Replace("|TECBlank|", " ") + @"\Status.txt");   //写状态信息文件
                // The message follows "Error:" with no space, for example "Error:Invalid message
                // ID: ..\x".
                sw4.WriteLine("Error:" + e.Message);
                sw4.Close();
                System.Windows.Forms.Application.Exit();
            }
        }

        /// <summary>
        /// Builds folder\messageID.eml and rejects IDs that would place the file anywhere other
        /// than directly inside the folder. Both paths are resolved with Path.GetFullPath. The
        /// file's full path must start with the folder's full path, ignoring case, and must contain
        /// no further '\' or '/' after that prefix. For example, the ID "42" gives "folder\42.eml",
        /// while "..\x" leaves the folder and "a/b" adds a subfolder, so both throw an IOException.
        /// The method returns the unresolved path, not the full one.
        /// </summary>
        private static string GetMessageFilePath(string folder, string messageID)
        {
            string filePath = folder + "\\" + messageID + ".eml";
            string baseFull = Path.GetFullPath(folder + "\\");
            string fileFull = Path.GetFullPath(filePath);
            if (!fileFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
                || fileFull.IndexOfAny(new char[] { '\\', '/' }, baseFull.Length) >= 0)
                throw new IOException("Invalid message ID: " + messageID);
            return filePath;
        }
    }
}
