// Instructor station: lists the program's pages on the left and shows the chosen one in the main area.
var pages = [['Status', '/status'], ['Modules', '/server'], ['Debug', '/debug'], ['Log', '/log?command=view&format=html'],
    ['Errors', '/errors'], ['Config', '/config?command=edit'], ['Airports', '/database?command=query&table=airports&filter=&format=HTML&limit=100'],
    ['Gate monitor', '/gatemonitor?profile=default'], ['IFE', '/ife?profile=default'], ['Seat map', '/seatmap'],
    ['Airport monitor', '/airportmonitor'], ['Send message', '/sendmessage'], ['Dispatch', '/dispatch'], ['ATC station', '/ATCStation']];
window.onload = function () {
    var left = document.getElementById('left'), frame = document.createElement('iframe');
    pages.forEach(function (p) {
        var a = document.createElement('a');
        a.href = p[1];
        a.target = 'view';
        a.textContent = p[0];
        left.appendChild(a);
    });
    frame.name = 'view';
    frame.src = pages[0][1];
    document.getElementById('main').appendChild(frame);
};
