// Stand-in for GenuineChannels (Belikov.GenuineChannels): the "gtcp" .NET Remoting client channel,
// its transport context, key store and parameters. The lock server it would reach is a server
// that commands other machines and is not here: a call through a gtcp proxy fails with a
// RemotingException, as an unreachable server does.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Messaging;
using Belikov.GenuineChannels.Parameters;
using Belikov.GenuineChannels.Security;
using Belikov.GenuineChannels.TransportContext;

namespace Belikov.GenuineChannels.Parameters
{
    public enum GenuineParameter { DefaultSecurityKey, MaxQueuedItems, MaxTimeSpanToReconnect, MaxContentSize, MaxTotalSize }

    public interface IParameterProvider
    {
        object this[GenuineParameter parameter] { get; set; }
    }

    internal sealed class ParameterProvider : IParameterProvider
    {
        readonly Dictionary<GenuineParameter, object> values = new Dictionary<GenuineParameter, object>();
        public object this[GenuineParameter parameter]
        {
            get => values.TryGetValue(parameter, out var v) ? v : null;
            set => values[parameter] = value;
        }
    }
}

namespace Belikov.GenuineChannels.Security
{
    public interface IKeyProvider { }

    /// <summary>A key that each side establishes with itself; held only as the channel's default.</summary>
    public class KeyProvider_SelfEstablishingSymmetric : IKeyProvider { }

    public interface IKeyStore
    {
        void SetKey(string name, IKeyProvider keyProvider);
        IKeyProvider GetKey(string name);
    }

    internal sealed class KeyStore : IKeyStore
    {
        readonly Dictionary<string, IKeyProvider> keys = new Dictionary<string, IKeyProvider>();
        public void SetKey(string name, IKeyProvider keyProvider) => keys[name] = keyProvider;
        public IKeyProvider GetKey(string name) => keys.TryGetValue(name, out var k) ? k : null;
    }
}

namespace Belikov.GenuineChannels.TransportContext
{
    public interface ITransportContext
    {
        IKeyStore IKeyStore { get; }
        IParameterProvider IParameterProvider { get; }
    }

    public interface ITransportContextProvider
    {
        ITransportContext ITransportContext { get; }
    }

    internal sealed class Context : ITransportContext
    {
        public IKeyStore IKeyStore { get; } = new KeyStore();
        public IParameterProvider IParameterProvider { get; } = new ParameterProvider();
    }
}

namespace Belikov.GenuineChannels.GenuineTcp
{
    public class GenuineTcpChannel : IChannelSender, ITransportContextProvider
    {
        public GenuineTcpChannel(IDictionary properties, IClientChannelSinkProvider clientSinkProvider, IServerChannelSinkProvider serverSinkProvider)
        {
            Properties = properties ?? new Hashtable();
            if (Properties["name"] is string name) ChannelName = name;
        }

        public IDictionary Properties { get; }
        public string ChannelName { get; } = "gtcp";
        public int ChannelPriority => 1;
        public ITransportContext ITransportContext { get; } = new Context();

        public string Parse(string url, out string objectURI)
        {
            objectURI = null;
            if (url == null || !url.StartsWith("gtcp://", StringComparison.OrdinalIgnoreCase)) return null;
            int slash = url.IndexOf('/', 7);
            if (slash < 0) return url;
            objectURI = url.Substring(slash + 1);
            return url.Substring(0, slash);
        }

        public IMessageSink CreateMessageSink(string url, object remoteChannelData, out string objectURI)
        {
            var channelUri = Parse(url, out objectURI);
            return channelUri == null ? null : new UnreachableServerSink(channelUri);
        }

        /// <summary>Each call fails: no gtcp server can be reached from this stand-in.</summary>
        sealed class UnreachableServerSink : IMessageSink
        {
            readonly string channelUri;
            public UnreachableServerSink(string channelUri) { this.channelUri = channelUri; }
            public IMessageSink NextSink => null;

            public IMessage SyncProcessMessage(IMessage msg) =>
                new ReturnMessage(new RemotingException("No server answers at " + channelUri + " (stand-in channel)."), (IMethodCallMessage)msg);

            public IMessageCtrl AsyncProcessMessage(IMessage msg, IMessageSink replySink)
            {
                replySink?.SyncProcessMessage(SyncProcessMessage(msg));
                return null;
            }
        }
    }
}
