/*
 * A client for an HTTP data-center service that logs a user in, logs them out, registers them and
 * launches an updater. Callers set Username and Password (and optionally HostAddress or
 * ShowServerErrorDetail), then call ClientLogin, ClientExit or ClientRegister. Each of these
 * builds a relative path with placeholders and passes it to GetResponse, which fills the
 * placeholders from the shared fields and downloads the reply as a string. The caller then matches
 * marker tokens in that reply to pick a ResponseResult. A successful login stores the user ID that
 * later $ID placeholders use, and some failures store extra text in OverheadInfo.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Diagnostics;

namespace GarnoDor
{
	/// <summary>
	/// CallaTra 数据中心客户端类
	/// </summary>
	public class CallaTraClient
	{
		#region CallaTra 数据中心客户端类定义
		/// <summary>
		/// Only GetResponse uses this field. It replaces it with a new instance on every call and
		/// disposes it before returning.
		/// </summary>
		private WebClient webClient;

		/// <summary>
		/// 用户属性
		/// </summary>
		private bool __showServerErrorDetail;
		private string __hostAddress;
		private string __softCode;
		private string __username;
		private string __password;
		private string __userID;
		private string __userInfo;
		private string __appDataPath;
		/// <summary>
		/// Stays null until ClientLogin runs. ClientLogin resets it on every call and fills it only
		/// for the banned and already-logged-in replies.
		/// </summary>
		private string __overheadInfo;

		/// <summary>
		/// 服务器响应结果枚举
		/// </summary>
		public enum ResponseResult : int
		{
			/// <summary>
			/// Members take implicit values 0 to 7 in declaration order, so inserting a member
			/// shifts every later value.
			/// </summary>
			AccountNotAvailable = 0,    // 通行证帐号或密码不可用
			BannedAccount,				// 通行证帐号被封停
			AccountHasLoggedIn,			// 通行证帐号已登录
			SuccessfulLogin,			// 客户端登录服务器成功
			UnexpectedError,			// 服务器返回意外的错误

			IPRegisterLimit,			// 相同IP今日已注册
			UsernameNotAvailable,		// 用户名已被使用
			SuccessfulRegister,			// 注册新用户成功
		}

		/// <summary>
		/// 构造函数,获取 CallaTra 数据中心服务器应该访问的默认地址,并设置默认软件编码.
		/// </summary>
		public CallaTraClient(string hostAddress, string softCode)
		{
			// The defaults are assigned before the arguments are checked, so a null argument keeps
			// the default. An empty string is not null and replaces it.
			this.__showServerErrorDetail = false;
			this.__hostAddress = "http://www.datacenter.example/GarnoDor/";
			this.__softCode = "07";
			this.__username = string.Empty;
			this.__password = string.Empty;
			this.__userID = string.Empty;
			this.__userInfo = string.Empty;
			this.__appDataPath = string.Empty;

			Console.WriteLine("CallaTraClient.CallaTraClient [CallaTra 数据中心客户端开始初始化：]");
			Console.WriteLine("CallaTraClient.CallaTraClient [默认服务器主机地址：{0}]", __hostAddress);
			Console.WriteLine("CallaTraClient.CallaTraClient [默认软件代码：{0}]", this.__softCode);

			if (hostAddress != null)
			{
				this.__hostAddress = hostAddress;
				Console.WriteLine("CallaTraClient.CallaTraClient [用户指定服务器主机地址：{0}]", __hostAddress);
			}

			if (softCode != null)
			{
				this.__softCode = softCode;
				Console.WriteLine("CallaTraClient.CallaTraClient [用户指定软件代码：{0}]", this.__softCode);
			}

			Console.WriteLine("CallaTraClient.CallaTraClient [CallaTra 数据中心客户端初始化结果：]");
			Console.WriteLine("CallaTraClient.CallaTraClient [服务器主机地址：{0}]", __hostAddress);
			Console.WriteLine("CallaTraClient.CallaTraClient [软件代码：{0}]", this.__softCode);
		}
		#endregion

		#region CallaTra 数据中心客户端类 - 公共方法
		/// <summary>
		/// 登录 CallaTra 数据中心服务器
		/// </summary>
		public ResponseResult ClientLogin()
		{
			string __getResponse;
			string[] __getResponseVars;
			// Clearing first ensures OverheadInfo never carries text from an earlier login
			// attempt.
			this.__overheadInfo = null;
			__getResponse = this.GetResponse(
				"_Global_Files/Global_User_Login.aspx?username=$USERNAME&password=$PASSWORD&code=" + this.__softCode );

			if (__getResponse != null)
			{
				// Tokens are tested in a fixed order, so a reply containing several tokens takes
				// the first branch that matches.
				if (__getResponse.IndexOf("ErrorCode") > -1)
				{
					if (__getResponse.IndexOf("ErrorCode174") > -1)
					{
						Console.WriteLine("CallaTraClient.ClientLogin [通行证帐号或密码不可用：{0}]", __getResponse);
						return ResponseResult.AccountNotAvailable;
					}
					else if (__getResponse.IndexOf("ErrorCode156") > -1)
					{
						Console.WriteLine("CallaTraClient.ClientLogin [通行证帐号被封停：{0}]", __getResponse);
						// Strips the token and its separator to leave the server's text, e.g.
						// "ErrorCode156|until later" gives "until later".
						this.__overheadInfo = __getResponse.Replace("ErrorCode156|", string.Empty);
						return ResponseResult.BannedAccount;
					}
					else if (__getResponse.IndexOf("ErrorCode691") > -1)
					{
						Console.WriteLine("CallaTraClient.ClientLogin [通行证帐号已登录：{0}]", __getResponse);
						this.__overheadInfo = __getResponse.Replace("ErrorCode691|", string.Empty);
						return ResponseResult.AccountHasLoggedIn;
					}
					else if (__getResponse.IndexOf("ErrorCode011") > -1)
					{
						Console.WriteLine("CallaTraClient.ClientLogin [客户端登录服务器成功：{0}]", __getResponse);
						// Expects at least one '|'. The field after the first '|' becomes the user
						// ID, e.g. "ErrorCode011|42|x" sets it to "42".
						__getResponseVars = __getResponse.Split('|');
						this.__userID = __getResponseVars[1];
						return ResponseResult.SuccessfulLogin;
					}
					else // Anyway...
					{
						Console.WriteLine("CallaTraClient.ClientLogin [Just in case：{0}]", __getResponse);
						return ResponseResult.UnexpectedError;
					}
				}
				else
				{
					Console.WriteLine("CallaTraClient.ClientLogin [服务器返回意外的错误：{0}]", __getResponse);
					return ResponseResult.UnexpectedError;
				}
			}
 			else
			{
				Console.WriteLine("CallaTraClient.ClientLogin [服务器返回失败的响应结果：null]");
				return ResponseResult.UnexpectedError;
			}
		}

		/// <summary>
		/// 退出 CallaTra 数据中心服务器
		/// </summary>
		public void ClientExit()
		{
			string __getResponse;
			// Only the token test decides which message is logged. Every branch returns without a
			// result, so the caller cannot tell whether logout succeeded.
			__getResponse = this.GetResponse(
				"_Global_Files/Global_User_Exit.aspx?username=$USERNAME&password=$PASSWORD&code=" + this.__softCode );

			if (__getResponse != null)
			{
				if (__getResponse.IndexOf("ErrorCode") > -1)
				{
					if (__getResponse.IndexOf("ErrorCode003") > -1)
					{
						Console.WriteLine("CallaTraClient.ClientExit [客户端退出服务器成功：{0}]", __getResponse);
						return;
					}
					else // Anyway...
					{
						Console.WriteLine("CallaTraClient.ClientExit [Just in case：{0}]", __getResponse);
						return;
					}
				}
				else
				{
					Console.WriteLine("CallaTraClient.ClientExit [服务器返回意外的错误：{0}]", __getResponse);
					return;
				}
			}
 			else
			{
				Console.WriteLine("CallaTraClient.ClientExit [服务器返回失败的响应结果：null]");
				return;
			}
		}

		/// <summary>
		/// 注册 CallaTra 数据中心用户
		/// </summary>
		public ResponseResult ClientRegister()
		{
			string __getResponse;
			// Unlike login and exit, this path sends no code parameter, so the software code is
			// not part of registration.
			__getResponse = this.GetResponse(
				"_Global_Files/Global_User_Register.aspx?username=$USERNAME&password=$PASSWORD" );

			if (__getResponse != null)
			{
				if (__getResponse.IndexOf("ErrorCode") > -1)
				{
					if (__getResponse.IndexOf("ErrorCode557") > -1)
					{
						Console.WriteLine("CallaTraClient.ClientRegister [相同IP今日已注册：{0}]", __getResponse);
						return ResponseResult.IPRegisterLimit;
					}
					else if (__getResponse.IndexOf("ErrorCode556") > -1)
					{
						Console.WriteLine("CallaTraClient.ClientRegister [用户名已被使用：{0}]", __getResponse);
						return ResponseResult.UsernameNotAvailable;
					}
					else if (__getResponse.IndexOf("ErrorCode555") > -1)
					{
						Console.WriteLine("CallaTraClient.ClientRegister [注册新用户成功：{0}]", __getResponse);
						return ResponseResult.SuccessfulRegister;
					}
					else // Anyway...
					{
						Console.WriteLine("CallaTraClient.ClientRegister [Just in case：{0}]", __getResponse);
						return ResponseResult.UnexpectedError;
					}
				}
				else
				{
					Console.WriteLine("CallaTraClient.ClientRegister [服务器返回意外的错误：{0}]", __getResponse);
					return ResponseResult.UnexpectedError;
				}
			}
 			else
			{
				Console.WriteLine("CallaTraClient.ClientRegister [服务器返回失败的响应结果：null]");
				return ResponseResult.UnexpectedError;
			}
		}

		/// <summary>
		/// 访问 CallaTra 数据中心网络接口
		/// </summary>
		public string GetResponse(string loadAddress)
		{
			// Proxy is set to null so the request goes directly to the host and ignores any system
			// proxy setting.
			this.webClient = new WebClient();
			this.webClient.Proxy = null;

			string __loadAddress = loadAddress;
			// Each placeholder is filled from the current field values. The username is
			// percent-encoded byte by byte through StringToUnicode, and the password goes through
			// WebUtility.UrlEncode. A placeholder absent from the path is left untouched.
			__loadAddress = __loadAddress.Replace("$ID", this.__userID);
			__loadAddress = __loadAddress.Replace("$USERNAME", StringToUnicode(this.__username));
			__loadAddress = __loadAddress.Replace("$PASSWORD", WebUtility.UrlEncode(this.__password));
			__loadAddress = __loadAddress.Replace("$SOFTCODE", this.__softCode);
			if (this.__showServerErrorDetail)
			{
				// This log line is built from the raw path and replaces every placeholder except
				// $PASSWORD, so that placeholder text appears in the log unchanged.
				Console.WriteLine("CallaTraClient.GetResponse [页面提交地址：{0}]", __hostAddress + loadAddress.Replace("$ID", this.__userID).Replace("$USERNAME", StringToUnicode(this.__username)).Replace("$SOFTCODE", this.__softCode));
			}

			string responseData = null;
			try
			{
				// HostAddress is joined to the path with no separator, so it must end in '/', as
				// the default does.
				responseData = webClient.DownloadString(
					__hostAddress + __loadAddress );
			}
			catch (WebException e)
			{
				// On a WebException the method returns null, unless details are enabled and a
				// response exists. In that case the error body becomes the return value, and
				// callers then parse it like a normal reply. Exceptions other than WebException
				// propagate.
				if (this.__showServerErrorDetail && e.Response != null)
				{
					WebResponse errResp = e.Response;
					Stream st = errResp.GetResponseStream();
					StreamReader sr = new StreamReader(st, System.Text.Encoding.Default);
					responseData = sr.ReadToEnd();
					sr.Close();
				}
			}

			// Dispose is reached only if no exception escapes the try block.
			this.webClient.Dispose();
			return responseData;
		}
		#endregion

		#region CallaTra 数据中心客户端类 - 公共属性
		/// <summary>
		/// [显示服务器错误提示信息] [是否显示服务器返回的错误信息详情以用于调试]
		/// </summary>
		public bool ShowServerErrorDetail
		{
			get { return __showServerErrorDetail; }
			set { __showServerErrorDetail = value; }
		}

		/// <summary>
		/// [服务器地址] [CallaTra 数据中心客户端访问服务器的主机地址,如为空则使用默认地址]
		/// </summary>
		public string HostAddress
		{
			get { return __hostAddress; }
			set { __hostAddress = value; }
		}

		/// <summary>
		/// [用户名] [CallaTra 数据中心服务器上的通行证登录用户名]
		/// </summary>
		public string Username
		{
			get { return __username; }
			set { __username = value; }
		}

		/// <summary>
		/// [密码] [CallaTra 数据中心服务器上的通行证登录密码]
		/// </summary>
		public string Password
		{
			get { return __password; }
			set { __password = value; }
		}

		/// <summary>
		/// [UserID] [此 UserID 由 CallaTra 数据中心服务器维护,保存此 UserID 在本地，供下线验证时使用]
		/// </summary>
		public string UserID
		{
			get { return __userID; }
			set { __userID = value; }
		}

		/// <summary>
		/// [UserInfo] [用户信息]
		/// </summary>
		public string UserInfo
		{
			get { return __userInfo; }
			set { __userInfo = value; }
		}

		/// <summary>
		/// [AppDataPath] [程序数据路径]
		/// </summary>
		public string AppDataPath
		{
			get { return __appDataPath; }
			set { __appDataPath = value; }
		}

		/// <summary>
		/// [附加信息] [调用用户登录类接口时，若返回结果为附加说明错误时将其返回值赋给此属性在程序中调用]
		/// </summary>
		public string OverheadInfo
		{
			// Read-only: only ClientLogin writes the backing field.
			get { return __overheadInfo; }
		}
		#endregion

		#region CallaTra 数据中心客户端类 - 辅助方法
		/// <summary>
		/// 执行当前软件的在线更新进程
		/// </summary>
		public void AppUpdate(string appPath, string softVerInfo, string softName)
		{
			// The updater is run from a fresh copy, so any stale CallaTraLiveUpdate_DL.exe is
			// deleted first. File.Copy throws if CallaTraLiveUpdate.exe is missing.
			if (File.Exists(appPath + @"\CallaTraLiveUpdate_DL.exe"))
				File.Delete(appPath + @"\CallaTraLiveUpdate_DL.exe");
			File.Copy(appPath + @"\CallaTraLiveUpdate.exe", appPath + @"\CallaTraLiveUpdate_DL.exe");

			Process myProcess = new Process();
			myProcess.StartInfo.FileName = appPath + @"\CallaTraLiveUpdate_DL.exe";
			// The arguments are separated by single spaces. Spaces in appPath become "%20" so the
			// path stays one argument, but softName and softVerInfo are passed as given.
			myProcess.StartInfo.Arguments = softName + " " + softVerInfo + " " + appPath.Replace(" ", "%20") + " " + this.__softCode;
			myProcess.Start();
			// Dispose releases only the local Process handle. The started updater keeps running,
			// and this method does not wait for it.
			myProcess.Dispose();
 		}

		/// <summary>
		/// [字符串转Unicode码形式] [字符串转 Unicode 码形式]
		/// </summary>
		public string StringToUnicode(string srcStr)
		{
			string uniStrs = string.Empty;
			// Encoding.Default is the system ANSI code page on .NET Framework and UTF-8 on .NET
			// Core and later, so the same name can give different bytes. A null input makes
			// GetBytes throw.
			byte[] uniCode = Encoding.Default.GetBytes(srcStr);
			for (int i = 0; i < uniCode.Length; i++)
			{
				// Each byte becomes "%" plus two uppercase hex digits, e.g. "ab" gives bytes 0x61
				// and 0x62 and the result "%61%62". An empty input returns an empty string.
				uniStrs += "%" + uniCode[i].ToString("X2");
			}
			uniStrs = uniStrs.ToUpper();
			return uniStrs;
		}
		#endregion
	}
}
