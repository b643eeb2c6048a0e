/*
 * A tree node holding a value and a changeable collection of child nodes; enumerating a node
 * yields only its direct children, not deeper descendants.
 */
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace GaldaTix.Collections
{
	public class Node<T> : IEnumerable<Node<T>>
	{
		public T Data { get; set; }
		public Collection<Node<T>> Nodes = new Collection<Node<T>>();
	
		public Node(T data)
		{
			Data = data;
		}

		public IEnumerator<Node<T>> GetEnumerator()
		{
			return Nodes.GetEnumerator();
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}
	}
}
