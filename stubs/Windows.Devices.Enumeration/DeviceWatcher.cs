// Stand-in for the Windows Runtime device enumeration API (Windows.Devices.Enumeration,
// Windows.Foundation), which net48 under Mono does not have. It holds only what the service's
// DNSSearcher calls: DeviceInformation.CreateWatcher, a DeviceWatcher with Start, Stop and the
// Added, Updated and Removed events, DeviceInformation/DeviceInformationUpdate with Name and
// Properties, and DeviceInformationKind. The watcher browses DNS-SD services over multicast DNS
// (Makaretu.Dns.Multicast): it asks for the service type named in the query's
// System.Devices.Dnssd.ServiceName (e.g. "_http._tcp") when an interface comes up and every minute, and reports each instance once
// its host, port and addresses are known, with the properties System.Devices.Dnssd.HostName,
// System.Devices.Dnssd.InstanceName, System.Devices.Dnssd.PortNumber (UInt16) and
// System.Devices.IpAddress (string[]).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using Makaretu.Dns;
using Windows.Foundation;

namespace Windows.Foundation
{
    public delegate void TypedEventHandler<TSender, TResult>(TSender sender, TResult args);
}

namespace Windows.Devices.Enumeration
{
    public enum DeviceInformationKind
    {
        Unknown = 0,
        DeviceInterface = 1,
        DeviceContainer = 2,
        Device = 3,
        DeviceInterfaceClass = 4,
        AssociationEndpoint = 5,
        AssociationEndpointContainer = 6,
        AssociationEndpointService = 7,
    }

    public class DeviceInformation
    {
        public string Id { get; internal set; }
        public string Name { get; internal set; }
        public DeviceInformationKind Kind { get; internal set; }
        public IReadOnlyDictionary<string, object> Properties { get; internal set; }

        public static DeviceWatcher CreateWatcher(string aqsFilter, IEnumerable<string> additionalProperties, DeviceInformationKind kind)
        {
            // Unlike the Windows Runtime CreateWatcher, which takes any AQS filter, this stub
            // accepts only a filter that names System.Devices.Dnssd.ServiceName and throws
            // ArgumentException for anything else. It also ignores additionalProperties, so every
            // Added, Updated and Removed event carries only the four fixed properties built by
            // makeproperties.
            var match = Regex.Match(aqsFilter ?? "", "System\\.Devices\\.Dnssd\\.ServiceName:=\"([^\"]+)\"");
            var domain = Regex.Match(aqsFilter ?? "", "System\\.Devices\\.Dnssd\\.Domain:=\"([^\"]+)\"");
            if (!match.Success)
                throw new ArgumentException("only DNS-SD service queries are supported", nameof(aqsFilter));
            return new DeviceWatcher(match.Groups[1].Value, domain.Success ? domain.Groups[1].Value : "local", kind);
        }
    }

    public class DeviceInformationUpdate
    {
        public string Id { get; internal set; }
        public IReadOnlyDictionary<string, object> Properties { get; internal set; }
    }

    /// <summary>
    /// The Windows Runtime DeviceWatcher also has a Status property and EnumerationCompleted and
    /// Stopped events. This stub has none of these, so a caller is never told that the first
    /// enumeration has finished or that the watcher has stopped.
    /// </summary>
    public class DeviceWatcher
    {
        private const int QUERYINTERVAL = 60000;

        private class Instance
        {
            public string label;
            public string target;
            public ushort port;
            public bool reported;
        }

        private readonly DomainName servicename;
        private readonly DeviceInformationKind watcherkind;
        private readonly object sync = new object();
        private readonly Dictionary<string, Instance> instances = new Dictionary<string, Instance>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, HashSet<string>> hostaddresses = new Dictionary<string, HashSet<string>>(StringComparer.OrdinalIgnoreCase);
        private MulticastService mdns;
        private ServiceDiscovery discovery;
        private Timer querytimer;

        public event TypedEventHandler<DeviceWatcher, DeviceInformation> Added;
        public event TypedEventHandler<DeviceWatcher, DeviceInformationUpdate> Updated;
        public event TypedEventHandler<DeviceWatcher, DeviceInformationUpdate> Removed;

        internal DeviceWatcher(string service, string domain, DeviceInformationKind kind)
        {
            servicename = new DomainName(service + "." + domain);
            watcherkind = kind;
        }

        public void Start()
        {
            lock (sync)
            {
                if (mdns != null) return;
                mdns = new MulticastService();
                discovery = new ServiceDiscovery(mdns);
                mdns.AnswerReceived += answerreceived;
                mdns.NetworkInterfaceDiscovered += interfacediscovered;
                discovery.ServiceInstanceShutdown += instanceshutdown;
                mdns.Start();
                querytimer = new Timer(querytimercallback, null, QUERYINTERVAL, QUERYINTERVAL);
            }
        }

        public void Stop()
        {
            lock (sync)
            {
                if (mdns == null) return;
                querytimer.Dispose();
                querytimer = null;
                mdns.AnswerReceived -= answerreceived;
                mdns.NetworkInterfaceDiscovered -= interfacediscovered;
                discovery.ServiceInstanceShutdown -= instanceshutdown;
                discovery.Dispose();
                mdns.Stop();
                mdns.Dispose();
                discovery = null;
                mdns = null;
                instances.Clear();
                hostaddresses.Clear();
            }
        }

        // The first query goes out once the service has joined the multicast group on an interface
        // (a query sent before is lost), and again whenever another interface comes up.
        private void interfacediscovered(object sender, NetworkInterfaceEventArgs e)
        {
            querytimercallback(null);
        }

        private void querytimercallback(object state)
        {
            try
            {
                lock (sync)
                {
                    mdns?.SendQuery(servicename, DnsClass.IN, DnsType.PTR);
                }
            }
            catch (Exception)
            {
                // no usable network interface at this moment; the next tick asks again
            }
        }

        private void answerreceived(object sender, MessageEventArgs e)
        {
            var records = e.Message.Answers.Concat(e.Message.AdditionalRecords).ToList();
            var events = new List<Action>();
            var asks = new List<DomainName>();

            lock (sync)
            {
                foreach (var ptr in records.OfType<PTRRecord>())
                {
                    // a zero time to live is a goodbye: ServiceInstanceShutdown removes the instance
                    if (ptr.Name != servicename || ptr.TTL == TimeSpan.Zero) continue;
                    var key = ptr.DomainName.ToString();
                    if (!instances.ContainsKey(key))
                    {
                        // the instance label as advertised; ToString escapes it (a space becomes \032)
                        instances[key] = new Instance { label = ptr.DomainName.Labels[0] };
                        asks.Add(ptr.DomainName);
                    }
                }

                foreach (var srv in records.OfType<SRVRecord>())
                {
                    Instance instance;
                    if (!instances.TryGetValue(srv.Name.ToString(), out instance)) continue;
                    instance.target = srv.Target.ToString();
                    instance.port = srv.Port;
                    if (!hostaddresses.ContainsKey(instance.target)) asks.Add(srv.Target);
                }

                var changedhosts = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                foreach (var address in records.OfType<AddressRecord>())
                {
                    var host = address.Name.ToString();
                    HashSet<string> set;
                    if (!hostaddresses.TryGetValue(host, out set)) hostaddresses[host] = set = new HashSet<string>();
                    if (set.Add(address.Address.ToString())) changedhosts.Add(host);
                }

                foreach (var pair in instances)
                {
                    var instance = pair.Value;
                    HashSet<string> set;
                    if (instance.target == null || !hostaddresses.TryGetValue(instance.target, out set)) continue;
                    var properties = makeproperties(instance, set);
                    var id = pair.Key;
                    if (!instance.reported)
                    {
                        instance.reported = true;
                        var info = new DeviceInformation { Id = id, Name = instance.label, Kind = watcherkind, Properties = properties };
                        events.Add(() => Added?.Invoke(this, info));
                    }
                    else if (changedhosts.Contains(instance.target))
                    {
                        var update = new DeviceInformationUpdate { Id = id, Properties = properties };
                        events.Add(() => Updated?.Invoke(this, update));
                    }
                }

                foreach (var name in asks)
                {
                    try
                    {
                        mdns?.SendQuery(name, DnsClass.IN, DnsType.ANY);
                    }
                    catch (Exception)
                    {
                    }
                }
            }

            foreach (var raise in events) raise();
        }

        private void instanceshutdown(object sender, ServiceInstanceShutdownEventArgs e)
        {
            DeviceInformationUpdate update = null;
            lock (sync)
            {
                var key = e.ServiceInstanceName.ToString();
                Instance instance;
                if (!instances.TryGetValue(key, out instance)) return;
                instances.Remove(key);
                if (!instance.reported) return;
                HashSet<string> set;
                hostaddresses.TryGetValue(instance.target, out set);
                update = new DeviceInformationUpdate { Id = key, Properties = makeproperties(instance, set ?? new HashSet<string>()) };
            }
            Removed?.Invoke(this, update);
        }

        private IReadOnlyDictionary<string, object> makeproperties(Instance instance, HashSet<string> addresses)
        {
            return new Dictionary<string, object>
            {
                { "System.Devices.Dnssd.HostName", instance.target.TrimEnd('.') },
                { "System.Devices.Dnssd.InstanceName", instance.label },
                { "System.Devices.Dnssd.PortNumber", instance.port },
                { "System.Devices.IpAddress", addresses.ToArray() },
            };
        }
    }
}
