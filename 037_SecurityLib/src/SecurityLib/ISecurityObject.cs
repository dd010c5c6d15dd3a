using System;


namespace SecurityLib
{
	public interface ISecurityObject
	{
		/// <summary>
		/// The Unique ID assigned to the resource in the Database
		/// </summary>
		Guid SecurityId { get; }

		/// <summary>
		/// Name of the Resource - Ideally identical to the Reosurce's database name
		/// </summary>
		string Name { get; }

		/// <summary>
		/// Ancestors in the resource tree - (parenst, grandparents, etc)
		/// </summary>
		System.Collections.ObjectModel.ReadOnlyCollection< ISecurityObject > Ancestors { get; }

		/// <summary>
		/// All descendants in the Resouce Tree (children, grandchildren, etc)
		/// </summary>
		System.Collections.ObjectModel.ReadOnlyCollection< ISecurityObject > Descendants { get; }

		/// <summary>
		/// Parents in the Resouce Tree
		/// </summary>
		System.Collections.ObjectModel.ReadOnlyCollection< ISecurityObject > Parents { get; }

		/// <summary>
		/// Children in the Resource Tree
		/// </summary>
		System.Collections.ObjectModel.ReadOnlyCollection< ISecurityObject > Children { get; }
	}
}
