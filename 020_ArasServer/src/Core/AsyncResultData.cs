/*
 * Holds what an asynchronous conversion callback needs after the request that started it has
 * returned: the requesting user's login, password and database, the server URL as a string, the
 * original request document, and the delegate that ends the conversion call. An instance is passed
 * as the async state of BeginConvert and read back in the completion callback. Every field is set
 * once in the constructor and only exposed through getters.
 */
using System;
using Aras.ConversionFramework.Converter;
using System.Diagnostics;
using System.Xml;

namespace Aras.Server.Core
{
	class AsyncResultData
	{
		readonly OnConvertCompleteCallback _serviceClientCallback;
		readonly XmlDocument _itemData;
		readonly String _url;
		readonly String _userName;
		readonly String _userPassword;
		readonly String _dataBase;
		
		internal AsyncResultData(string login, string password, string database, Uri serverUrl, OnConvertCompleteCallback serviceClientCallback, XmlDocument itemData)
		{
			_userName = login;
			_userPassword = password;
			_dataBase = database;
			_serviceClientCallback = serviceClientCallback;
			_itemData = itemData;
			_url = serverUrl.ToString();
		}
		
		internal String Url
		{

			[DebuggerNonUserCode()]
			get
			{
				return _url;
			}
		}
		
		internal String UserName
		{
			[DebuggerNonUserCode()]
			get
			{
				return _userName;
			}
		}

		internal String UserPassword
		{
			[DebuggerNonUserCode()]
			get
			{
				return _userPassword;
			}
		}

		internal String DataBase
		{
			[DebuggerNonUserCode()]
			get
			{
				return _dataBase;
			}
		}
		
		internal OnConvertCompleteCallback ServiceClientCallback
		{
			[DebuggerNonUserCode()]
			get
			{
				return _serviceClientCallback;
			}
		}

		internal XmlDocument ItemData
		{
			[DebuggerNonUserCode()]
			get
			{
				return _itemData;
			}
		}
		
		/// <summary>
		/// Signature of the end-of-call method, which turns a completed async result into
		/// conversion results or throws the call's error.
		/// </summary>
		internal delegate FileConversionResult[] OnConvertCompleteCallback(IAsyncResult result);
	}
}
