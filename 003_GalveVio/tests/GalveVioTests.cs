using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using GalveVio;
using GalveVioHost;
using Xunit;

/// <summary>
/// The SDK service stand-in, started once in this process; port 8082 is fixed in GalveVio, so every
/// test that uses it is in this one collection.
/// </summary>
public class SimulatorFixture
{
    public readonly GalbeRiaConnect connection = new GalbeRiaConnect();

    public SimulatorFixture()
    {
        Simulator.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "simulator.txt"));
        connection.Connect();
        // Until's result is ignored here: if the failures never arrive, the fixture is still built
        // after about five seconds, and the failure tests then fail later at Single.
        Until(() => connection.getFailures().Any());
    }

    /// <summary>Waits up to five seconds for a condition.</summary>
    public static bool Until(Func<bool> condition)
    {
        // The loop calls condition at most 50 times with 100 ms sleeps, then once more for the
        // result, so the result reflects the state at the end even when the condition turned true
        // during the last sleep; condition runs between 2 and 51 times.
        for (var i = 0; i < 50 && !condition(); i++)
            Thread.Sleep(100);
        return condition();
    }
}

[CollectionDefinition("simulator")]
public class SimulatorCollection : ICollectionFixture<SimulatorFixture> { }

[Collection("simulator")]
public class GalveVioTests
{
    readonly GalbeRiaConnect connection;

    public GalveVioTests(SimulatorFixture fixture)
    {
        connection = fixture.connection;
    }

    [Fact]
    public void ConnectsNowOrOnceTheGuardFindsTheHostAndFailsWithoutOne()
    {
        Assert.True(connection.isConnected);
        Assert.Throws<NotConnectedException>(() => new GalbeRiaConnect().Connect("nohost.invalid"));

        var later = new GalbeRiaConnect();
        var connected = false;
        later.onConnect += () => connected = true;
        // With false as the second argument, the test expects Connect to return unconnected and
        // onConnect to fire later, once the host answers.
        later.Connect("localhost", false);
        Assert.False(later.isConnected);
        Assert.True(SimulatorFixture.Until(() => connected && later.isConnected));
        later.Dispose();
    }

    [Fact]
    public void DataRefsFollowTheHostAndWriteToIt()
    {
        var offline = new DataRef("sim/altitude", new GalbeRiaConnect());
        Assert.Throws<DataRefNotReady>(() => offline.value);
        Assert.Throws<InvalidData>(() => offline.value = 100.0);
        Assert.Equal(DataRefStateEnum.Error, new DataRef("sim/nothing", connection).DataRefState);

        var altitude = new DataRef<double>("sim/altitude", connection);
        Assert.Equal(DataRefStateEnum.Valid, altitude.DataRefState);
        var changes = new List<object>();
        altitude.onDataChange += d => { lock (changes) changes.Add(d.value); };
        // Set converts "4200" to the type from simulator.txt and pushes it to every session that
        // registered sim/altitude, so the handler sees the double 4200.0, not the string.
        Simulator.Set("sim/altitude", "4200");
        Assert.True(SimulatorFixture.Until(() => { lock (changes) return changes.Contains(4200.0); }));
        Assert.Equal(4200.0, altitude.value);
        Assert.Throws<InvalidData>(() => altitude.value = 100.0);

        var com1 = new DataRef<int>("sim/com1", connection);
        com1.value = 12800;
        Assert.Equal(12800, connection.ReadDataRef("sim/com1"));

        // After Dispose, com1.value must keep its last value; a push of 13000 gets half a second
        // to arrive. The test can only show that nothing arrives by waiting. sim/com1 stays at
        // 13000 in the shared service after this test.
        com1.Dispose();
        var seen = com1.value;
        Simulator.Set("sim/com1", "13000");
        Thread.Sleep(500);
        Assert.Equal(seen, com1.value);
    }

    [Fact]
    public void ReadDataRefGivesTheValueOrNotFound()
    {
        Assert.Equal("DLH123", connection.ReadDataRef("sim/callsign"));
        Assert.Throws<DataRefNotFoundException>(() => connection.ReadDataRef("sim/nothing"));
    }

    [Fact]
    public void DescriptionsListEveryDataRef()
    {
        var com1 = connection.getDataRefDescriptions().Single(d => d.Name == "sim/com1");
        Assert.True(com1.CanWrite);
        Assert.Equal("Int32", com1.DataType);
        Assert.Equal(4, connection.getDataRefDescriptions().Count());
    }

    [Fact]
    public void ArmedFailuresAreNewThenTriggeredThenRemoved()
    {
        Assert.Throws<ArgumentException>(() => ArmedFailure.Create(new Failure[0]));
        var events = new List<object>();
        ArmedFailureEventDelegate onNew = a => { lock (events) events.Add(a); };
        // onNew is static and outlives this test, so it is removed in finally.
        ArmedFailure.onNew += onNew;
        try
        {
            var fire = connection.getFailures().Single(f => f.id == "ENG1_FIRE");
            var armed = ArmedFailure.Create(new FailureCondition { time = DateTime.Now.AddSeconds(2) }, fire);
            armed.onTrigger += a => { lock (events) events.Add("trigger"); };
            armed.onRemove += a => { lock (events) events.Add("remove"); };
            Assert.InRange(armed.condition.seconds.Value, 1, 2);
            Assert.Contains(armed, connection.getArmedFailures());
            Assert.False(armed.isActive);
            Assert.True(SimulatorFixture.Until(() => armed.isActive));
            armed.Reset();
            Assert.True(SimulatorFixture.Until(() => !armed.isAlive));
            // onNew is static: other connections' failures may show there too
            lock (events)
                Assert.Equal(new object[] { armed, "trigger", "remove" }, events.Where(e => e is string || e == armed));
            Assert.DoesNotContain(armed, connection.getArmedFailures());

            var hydraulics = connection.getFailures().Single(f => f.id == "HYD_A").Activate();
            Assert.True(SimulatorFixture.Until(() => hydraulics.isActive));
            hydraulics.Reset();
        }
        finally
        {
            ArmedFailure.onNew -= onNew;
        }
    }

    [Fact]
    public void TrainingCallsReachTheHost()
    {
        Assert.True(connection.createTCASConflict(5, 300, 90));
        Assert.True(connection.createWindshear(true, 1500));
        Assert.True(connection.windshearArmed());
        connection.clearWindshear();
        Assert.False(connection.windshearArmed());
        Assert.True(connection.setUnusualAttitude(30, 60));
        connection.setSDKPriorityMode(true);
    }
}
