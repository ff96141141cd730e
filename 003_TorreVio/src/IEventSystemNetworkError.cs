/*
 * Event contract that exposes a network interface and a 16-bit port.
 */
using System;

namespace TorreVio
{
    public interface IEventSystemNetworkError : IEventCategorySystem
	{
		INetworkInterface Interface
		{
			get;
		}
		System.UInt16 Port
		{
			get;
		}
	}
}
