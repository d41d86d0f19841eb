-- One device of each wiring path that works against the camera stand-in (stubs/camera) and the
-- service's own folders, for the service's server database. Run with sqlite3 on data/server.db
-- while the service is stopped; the service attaches them after the administrator stand-in sent
-- camera-dataset.xml (which holds their device types). Paths: /srv/camera/replay holds the
-- camera's replay/clip.mp4, /srv/camera/media is the recording folder; change them to yours.
-- Device 1: file source (type 202, brand 202), replays the MP4 files of a folder.
-- Device 2: fake MJPEG camera (type 9001, fakevideo): pictures from fake/2.jpg in the service's folder.
-- Device 3: Axis MJPEG camera (type 101, brand 1, mediatypeid 1) at the camera stand-in, with PTZ
--           (ptz 1), I/O (port 1: 2 inputs, 2 outputs) and tour 1 (presets 1 and 2 in turn).
-- Device 4: RTSP camera (type 1000000: a plain RTSP address, the URI is the address) at the camera
--           stand-in's RTSP port, audiomode 1: H.264 and PCMU over the RTSP connection.
-- Device 5: ONVIF camera (type 999999: a plain ONVIF device, Media 1) at the camera stand-in; its
--           services' paths are in DYNAMICADDRESS, STREAMS.token is the media profile; the RTSP
--           address comes from GetStreamUri (the stand-in's RTSP port).
-- All five record every frame (recording rule 1, type 3 in every quarter) into media store 1,
-- and input 1 of device 3 is an event source (id (1-1)*255744 + (3-1)*256 + 3 = 515, significant
-- in every quarter).
INSERT INTO DEVICES(id,name,address,port,devicetypeid,ptz,recordingruleid) VALUES(1,'File replay','file:///srv/camera/replay',0,202,0,1);
INSERT INTO DEVICES(id,name,address,port,devicetypeid,ptz,recordingruleid) VALUES(2,'Fake MJPEG','127.0.0.1',80,9001,0,1);
INSERT INTO DEVICES(id,name,address,port,devicetypeid,ptz,recordingruleid) VALUES(3,'Axis camera','127.0.0.1:10310',1,101,1,1);
UPDATE DEVICES SET tourid=1 WHERE id=3;
INSERT INTO TOURS(id,deviceid,random,resumetime) VALUES(1,3,0,30);
INSERT INTO TOURACTIONS(tourid,actionid,deviceid,presetid,speed,delay) VALUES(1,1,3,1,50,2);
INSERT INTO TOURACTIONS(tourid,actionid,deviceid,presetid,speed,delay) VALUES(1,2,3,2,50,2);
INSERT INTO DEVICES(id,name,address,port,devicetypeid,ptz,audiomode,recordingruleid) VALUES(4,'RTSP camera','rtsp://127.0.0.1:10311/stream',0,1000000,0,1,1);
INSERT INTO DEVICES(id,name,address,port,devicetypeid,ptz,audiomode,recordingruleid) VALUES(5,'ONVIF camera','127.0.0.1:10310',0,999999,1,1,1);
INSERT INTO DYNAMICADDRESS(id,deviceservice,eventservice,imagingservice,mediaservice,media2service,ptzservice) VALUES(5,'/onvif/device_service','/onvif/event_service','/onvif/imaging_service','/onvif/media_service','','/onvif/ptz_service');
INSERT INTO STREAMS(deviceid,streamid,mediatypeid,framerate,primaryframerate,secondaryframerate) VALUES(1,1,1,10,600,300);
INSERT INTO STREAMS(deviceid,streamid,mediatypeid,framerate,primaryframerate,secondaryframerate) VALUES(2,1,1,10,600,300);
INSERT INTO STREAMS(deviceid,streamid,mediatypeid,framerate,primaryframerate,secondaryframerate) VALUES(3,1,1,5,300,300);
INSERT INTO STREAMS(deviceid,streamid,mediatypeid,framerate,primaryframerate,secondaryframerate) VALUES(4,1,0,5,300,300);
INSERT INTO STREAMS(deviceid,streamid,mediatypeid,framerate,primaryframerate,secondaryframerate,token) VALUES(5,1,0,5,300,300,'profile_1');
-- One SECONDSTREAM row per device (the second stream stays off: STREAMS.secondstream 0).
INSERT INTO SECONDSTREAM(deviceid) VALUES(1);
INSERT INTO SECONDSTREAM(deviceid) VALUES(2);
INSERT INTO SECONDSTREAM(deviceid) VALUES(3);
INSERT INTO SECONDSTREAM(deviceid) VALUES(4);
INSERT INTO SECONDSTREAM(deviceid) VALUES(5);
INSERT INTO RECORDINGRULES(id,name,audio,low,average,high,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6) VALUES(1,'always',1,9999,9999,9999,'333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333','333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333','333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333','333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333','333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333','333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333','333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333333');
INSERT INTO MEDIASTORES(id,recorderid,path) VALUES(1,0,'/srv/camera/media');
INSERT INTO EVENTSOURCES(id,active,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6) VALUES(515,1,'222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222','222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222','222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222','222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222','222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222','222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222','222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222');
-- The ONVIF topic Device/Trigger/DigitalInput of device 5 is its dynamic event 1 (event source
-- (1-1)*255744 + (5-1)*256 + 111 = 1135, significant in every quarter).
INSERT INTO DYNAMICEVENT(deviceid,sourceid,name) VALUES(5,1,'Device\Trigger\DigitalInput');
INSERT INTO EVENTSOURCES(id,active,schedule0,schedule1,schedule2,schedule3,schedule4,schedule5,schedule6) VALUES(1135,1,'222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222','222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222','222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222','222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222','222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222','222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222','222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222222');
