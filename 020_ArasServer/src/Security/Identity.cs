using System;
using Aras.Server.Core;
using System.Security.Principal;

namespace Aras.Server.Security
{
	/// <summary>
	/// Class provides functionality to work with identities
	/// </summary>
	public class Identity
	{
		private readonly string _idVar;

		/// <summary>
		/// Represents constructor of Identity class
		/// </summary>
		/// <param name="id">Id of current identity</param>	
		private Identity(string id)
		{
			if (id == null)
				throw new ArgumentNullException("id");

			this._idVar = id;
		}

		/// <summary>
		/// <para xml:lang="en">Represents current Identity's ID</para>
		/// <para xml:lang="ru">Идентификатор течущего идентификатора</para>
		/// </summary>
		public string Id
		{
			get
			{
				return this._idVar;
			}
		}

		/// <summary>
		/// Identity constructor.
		/// </summary>
		/// <param name="id">Identity ID</param>
		/// <returns>Instance of class <see cref="Identity"/></returns>
		public static Identity GetById(string id)
		{
			return new Identity(id);
		}

		/// <summary>
		/// Returns ID of identity with given name. Uses user's CCO, see method <see cref="GetByName(string, CallContext)"/> to get an ID of another user.
		/// </summary>
		/// <param name="name">Name of identity</param>
		/// <returns>Instance of class <see cref="Identity"/> with given name</returns>
		public static Identity GetByName(string name)
		{
            // Reading Current.CCO here throws if there is no current context, unlike the overload
            // below.
            return GetByName(name, InnovatorServerContext.Current.CCO);
		}

		/// <summary>
		/// Returns ID of identity with given name. Uses given user's CCO.
		/// </summary>
		/// <param name="name">Name of identity</param>
		/// <param name="alternativeCco">CallContext to call method from</param>
		/// <returns>Instance of class <see cref="Identity"/> with given name</returns>
		public static Identity GetByName(string name, CallContext alternativeCco)
		{
			 // Reading InnovatorServerContext.Current may throw NullReferenceException when there
			 // is no current context; that case is treated as having none.
			 InnovatorServerContext context = null;
			 try
			 { context = InnovatorServerContext.Current; }
			 catch (NullReferenceException)
			 {}
			 
			 // The current context's CCO is used whenever it exists, so alternativeCco is used
			 // only with no context or a null CCO.
			 CallContext cco = (context != null && context.CCO != null) ? context.CCO : alternativeCco;
			// If the cache returns nothing for the name, reading .Id throws.
			return new Identity(cco.Cache.GetIdentityInfoFromCache(CriteriaType.Name, name).Id);
		}
	}
}
