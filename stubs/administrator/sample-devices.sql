-- Sample devices for the service's own server database (the devices are not part of the administrator
-- dataset). Run with sqlite3 on the server database while the service is stopped; the service attaches
-- them after the administrator stand-in has identified it and sent dataset.xml (completestartup -> attachbasedevices).
-- Device 1: "file" device (type 202, brand 202) replaying the recordings in a folder (address = file:// and the folder's full path; it replays the .mp4 and .ats files in it).
-- Device 2: fake MJPEG camera (type 9001, fakevideo), its pictures come from the service's fake folder.
-- Stream 1 is a device's primary stream (live view and recording read it).
-- Every device also holds one SECONDSTREAM row (its second stream's settings, off while
-- STREAMS.secondstream is 0), as the service pairs DEVICES, STREAMS and SECONDSTREAM rows.
-- Columns as the service reads them (MainServerDataSet DEVICES and STREAMS); a column the database
-- holds beyond these keeps its default.
INSERT INTO DEVICES(id,name,address,port,username,password,usessl,devicetypeid,ptz,audiomode,audiodeviceid,detailoffset,recordoffset,dewarptype,encrypt,iomodel,persistent,recordingruleid,siaaccount,siadevice,syncedge,tourid)
VALUES(1,'File replay','file:///srv/replay',0,'','',0,202,0,0,0,0,0,0,0,0,0,0,'',0,0,0);
INSERT INTO DEVICES(id,name,address,port,username,password,usessl,devicetypeid,ptz,audiomode,audiodeviceid,detailoffset,recordoffset,dewarptype,encrypt,iomodel,persistent,recordingruleid,siaaccount,siadevice,syncedge,tourid)
VALUES(2,'Fake MJPEG','127.0.0.1',80,'','',0,9001,0,0,0,0,0,0,0,0,0,0,'',0,0,0);
INSERT INTO STREAMS(deviceid,streamid,mediatypeid,resolutionid,framerate,primaryframerate,secondaryframerate,compression,profile,bitrate,maxbitrate,bitratepriority,rotation,custom,virtual,token,buffer,noaspect,secondstream,streamindex)
VALUES(1,1,1,0,10,10,5,50,'',0,0,0,0,0,0,'',0,0,0,0);
INSERT INTO STREAMS(deviceid,streamid,mediatypeid,resolutionid,framerate,primaryframerate,secondaryframerate,compression,profile,bitrate,maxbitrate,bitratepriority,rotation,custom,virtual,token,buffer,noaspect,secondstream,streamindex)
VALUES(2,1,1,0,10,10,5,50,'',0,0,0,0,0,0,'',0,0,0,0);
INSERT INTO SECONDSTREAM(deviceid) VALUES(1);
INSERT INTO SECONDSTREAM(deviceid) VALUES(2);
