/*
 * Round-trips eRoutes request and response message contracts through WCF's typed message
 * converter, using the XmlSerializer format and SOAP 1.1. Each trip turns the object into a
 * Message, buffers it and rebuilds the object from a fresh copy, so the assertions see only what
 * survived the wire. The checks cover scalar, nested, array and nullable members, and unset
 * nullable members must come back null rather than as defaults.
 */
using System;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4;
using Xunit;
using DateTimeOffset = TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4.DateTimeOffset;

public class ERoutesMessageTests
{
    /// <summary>
    /// Each operation name is appended to this prefix to form the SOAP action.
    /// </summary>
    private const string Actions = "http://eRoutes.info/webservices/DraraRenService/";

    // Sends a message contract through the XmlSerializer format of the eRoutes client (SOAP 1.1).
    private static T RoundTrip<T>(T message, string action)
    {
        // A converter is created per message type and action.
        TypedMessageConverter converter = TypedMessageConverter.Create(typeof(T), Actions + action, new XmlSerializerFormatAttribute { SupportFaults = true });
        // A Message can be read only once, so it is buffered with no practical size limit and then
        // read from a new copy.
        MessageBuffer buffer = converter.ToMessage(message, MessageVersion.Soap11).CreateBufferedCopy(int.MaxValue);
        return (T)converter.FromMessage(buffer.CreateMessage());
    }

    [Fact]
    public void RequestsAndResponsesSurviveTheClientSerializer()
    {
        var from = new DateTime(2021, 5, 1, 0, 0, 0, DateTimeKind.Utc);
        var list = RoundTrip(new getProjectSettingsRequest(new getProjectSettings { domainID = "d1", startDateTime = from, endDateTime = from.AddDays(7) }), "getProjectSettings");
        Assert.Equal("d1", list.getProjectSettings.domainID);
        Assert.Equal(from.AddDays(7), list.getProjectSettings.endDateTime);

        // The response is sent under the same getProjectSettings action as its request.
        var listed = RoundTrip(new getProjectSettingsResponse
        {
            getProjectSettingsResponse1 = new[]
            {
                new ProjectSetting { projectID = "p1", startTime = new DateTimeOffset { DateTime = from, OffsetMinutes = -300 }, domain = new projectDomain { domainID = "d1" } },
                new ProjectSetting { projectID = "p2" },
            }
        }, "getProjectSettings");
        Assert.Equal(2, listed.getProjectSettingsResponse1.Length);
        Assert.Equal(-300, listed.getProjectSettingsResponse1[0].startTime.OffsetMinutes);
        Assert.Equal("d1", listed.getProjectSettingsResponse1[0].domain.domainID);
        // The second setting never had a start time, and it must come back as null.
        Assert.Null(listed.getProjectSettingsResponse1[1].startTime);

        var one = RoundTrip(new getProjectSettingRequest(new getProjectSetting { domainID = "d1", projectID = "p1" }), "getProjectSetting");
        Assert.Equal("p1", one.getProjectSetting.projectID);

        // This nests a setting with sensor, thermal row with spots, and weather arrays inside a
        // single-setting response.
        var project = RoundTrip(new getProjectSettingResponse
        {
            getProjectSettingResponse1 = new SingleProjectSetting
            {
                projectSetting = new ProjectSetting
                {
                    projectID = "p1", numberOfSensors = 2, layerThickness = 0.05,
                    sensorsOffMat = new[] { new projectSensorOffMat { sensorNumber = 2, sensorOffMat = true } },
                    thermalRows = new[]
                    {
                        new projectThermalRow { distance = 125, gpsLatitude = 48.1, timeStamp = new DateTimeOffset { DateTime = from },
                                                spots = new[] { new projectThermalSpot { spotValue = 1505 }, new projectThermalSpot { spotValue = 1490 } } },
                    },
                    weatherData = new[] { new projectWeatherData { airTemperature = 215, gpsLatitude = 4810000 } },
                }
            }
        }, "getProjectSetting");
        ProjectSetting setting = project.getProjectSettingResponse1.projectSetting;
        Assert.Equal(2, setting.numberOfSensors);
        Assert.Equal(0.05, setting.layerThickness);
        // rollingRadius was never set, so null shows the missing element is not read back as zero.
        Assert.Null(setting.rollingRadius);
        Assert.Equal(2, setting.sensorsOffMat[0].sensorNumber);
        Assert.Equal(125, setting.thermalRows[0].distance);
        Assert.Null(setting.thermalRows[0].gpsLongitude);
        Assert.Equal(1490, setting.thermalRows[0].spots[1].spotValue);
        // The expected value is cast to short so that it compares with the short field's type.
        Assert.Equal((short)215, setting.weatherData[0].airTemperature);
        Assert.Null(setting.weatherData[0].gpsAltitude);
    }
}
