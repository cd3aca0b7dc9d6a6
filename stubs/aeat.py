#!/usr/bin/env python3
"""STAND-IN for the Spanish tax agency's web services, for AEATCom's runs and tests.

Not the agency's software: a small HTTPS server on 127.0.0.1:443, reached at the agency's own host
names through /etc/hosts (preparar.sh). Each answer is computed from the request, the client
certificate and the taxpayers kept in contribuyentes.json; filings, sessions and TicketGOV sendings
are kept in memory while it runs. Python 3 standard library only.

    python3 aeat.py DIR     DIR holds ca.crt, servidor.crt and servidor.key
"""
import hashlib
import itertools
import json
import os
import re
import ssl
import sys
import threading
import time
import urllib.parse
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from xml.etree import ElementTree
from xml.sax.saxutils import escape

ENC = 'iso-8859-15'
HTML = 'text/html; charset=ISO-8859-1'
with open(os.path.join(os.path.dirname(os.path.abspath(__file__)), 'contribuyentes.json'), encoding='utf-8') as f:
    CONTRIBUYENTES = {c['nif']: c for c in json.load(f)}
# The informative models Informativas.vb names; their ServVali errors come inside <errores>.
INFORMATIVAS = {'180', '182', '184', '188', '190', '193', '198', '280', '296', '345', '347', '349'}
NS_VNIF = 'http://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/burt/jdit/ws/'

PRESENTACIONES = {}  # CSV -> filing
SESIONES = {}        # (cookie, cookie) -> NIF
ENVIOS = {}          # TicketGOV IDENVIO -> sending
numeros = itertools.count(1)
cerrojo = threading.Lock()


def cabecera(texto):
    """(model, year) named by a return's header: '<T' + model + '0' + year, or an informative
    return's type-1 record '1' + model + year + NIF."""
    m = re.match(r'<T(\d{3})0(\d{4})', texto) or re.match(r'1(\d{3})(\d{4})[0-9A-Z]{9}', texto)
    return m.groups() if m else None


def comprobar(texto, modelo, ejercicio):
    if not texto.strip():
        return ['El fichero de la declaración está vacío']
    c = cabecera(texto)
    if not c:
        return ['La cabecera de la declaración no es válida']
    return ([f'El modelo de la cabecera ({c[0]}) no es el modelo {modelo}'] if c[0] != modelo else []) + \
           ([f'El ejercicio de la cabecera ({c[1]}) no es el ejercicio {ejercicio}'] if c[1] != ejercicio else [])


def nif_valido(nif):
    """The DNI/NIE letter or a company's control character is right."""
    nif = (nif or '').upper()
    m = re.fullmatch(r'([XYZ]\d{7}|\d{8})([A-Z])', nif)
    if m:
        return 'TRWAGMYFPDXBNJZSQVHLCKE'[int(str('XYZ'.find(m[1][0])) + m[1][1:] if m[1][0] in 'XYZ' else m[1]) % 23] == m[2]
    m = re.fullmatch(r'[ABCDEFGHJNPQRSUVW](\d{7})([0-9A-J])', nif)
    if m:
        d = [int(x) for x in m[1]]
        c = (10 - (sum(d[1::2]) + sum(sum(divmod(2 * x, 10)) for x in d[0::2])) % 10) % 10
        return m[2] in (str(c), 'JABCDEFGHI'[c])
    return False


def nombre(c):
    return c.get('razon') or c['apellidos'] + ' ' + c['nombre']


def coincide(dado, c):
    """A name given for a taxpayer matches when it starts the name the agency keeps."""
    dado = ' '.join((dado or '').upper().split())
    return bool(dado) and nombre(c).startswith(dado)


def sha512(texto):
    return hashlib.sha512(texto.encode(ENC)).hexdigest().upper()


def pdf(lineas):
    """A one-page PDF holding the given lines."""
    texto = ''.join('(%s) \'' % l.replace('\\', '\\\\').replace('(', '\\(').replace(')', '\\)') for l in lineas)
    contenido = ('BT /F1 12 Tf 60 780 Td 18 TL ' + texto + ' ET').encode('cp1252', 'replace')
    objetos = [b'<< /Type /Catalog /Pages 2 0 R >>', b'<< /Type /Pages /Kids [3 0 R] /Count 1 >>',
               b'<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>',
               b'<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>',
               b'<< /Length %d >>\nstream\n%s\nendstream' % (len(contenido), contenido)]
    salida, posiciones = b'%PDF-1.4\n', []
    for i, o in enumerate(objetos, 1):
        posiciones.append(len(salida))
        salida += b'%d 0 obj\n%s\nendobj\n' % (i, o)
    xref = len(salida)
    salida += b'xref\n0 %d\n0000000000 65535 f \n' % (len(objetos) + 1) + b''.join(b'%010d 00000 n \n' % p for p in posiciones)
    return salida + b'trailer\n<< /Size %d /Root 1 0 R >>\nstartxref\n%d\n%%%%EOF\n' % (len(objetos) + 1, xref)


def errores_e(mensajes):
    """The messages as <E00>, <E01>...: one tag per message."""
    return '<html><body>' + ''.join('<E%02d>%s</E%02d>' % (i, m, i) for i, m in enumerate(mensajes)) + '</body></html>'


def registrar(nif, modelo, ejercicio, **mas):
    """Keeps a filing and returns it with its CSV, computed from the filing itself."""
    with cerrojo:
        n = next(numeros)
        ahora = time.localtime()
        csv = hashlib.sha1(f'{nif}|{modelo}|{ejercicio}|{n}|{time.time()}'.encode()).hexdigest().upper()[:16]
        PRESENTACIONES[csv] = p = dict(nif=nif, modelo=modelo, ejercicio=ejercicio, csv=csv, numero=n,
                                       fecha=time.strftime('%d-%m-%Y', ahora), hora=time.strftime('%H:%M:%S', ahora), **mas)
    return p


class Agencia(BaseHTTPRequestHandler):
    protocol_version = 'HTTP/1.1'

    def do_GET(self):
        self.atender()

    def do_POST(self):
        self.atender()

    def atender(self):
        self.url = urllib.parse.urlsplit(self.path)
        self.cuerpo = self.rfile.read(int(self.headers.get('Content-Length') or 0))
        self.campos = dict(urllib.parse.parse_qsl(self.url.query, keep_blank_values=True, encoding=ENC))
        if 'urlencoded' in (self.headers.get('Content-Type') or ''):
            self.campos.update(urllib.parse.parse_qsl(self.cuerpo.decode('ascii', 'replace'), keep_blank_values=True, encoding=ENC))
        for patron, servicio in RUTAS:
            if re.search(patron, self.url.path):
                return servicio(self)
        self.responder('text/plain', 'Servicio desconocido', codigo=404)

    def responder(self, tipo, datos, cabeceras=(), codigo=200):
        datos = datos.encode(ENC, 'replace') if isinstance(datos, str) else datos
        self.send_response(codigo)
        self.send_header('Content-Type', tipo)
        self.send_header('Content-Length', str(len(datos)))
        for nombre_cabecera, valor in cabeceras:
            self.send_header(nombre_cabecera, valor)
        self.end_headers()
        self.wfile.write(datos)

    def certificado(self, *nifs):
        """A client certificate came whose subject holds one of the NIFs."""
        sujeto = ' '.join(v for rdn in (self.connection.getpeercert() or {}).get('subject', ()) for _, v in rdn).upper()
        return any(n and n.upper() in sujeto for n in nifs)

    # Validation and print preview -------------------------------------------------------------
    def validar(self):
        texto, modelo, ejercicio = self.campos.get('FIC', ''), self.campos.get('MOD', ''), self.campos.get('EJF', '')
        errores = comprobar(texto, modelo, ejercicio)
        informativa = modelo in INFORMATIVAS
        if not errores:
            previa = self.url.path.endswith('vistaprevia') or (informativa and self.url.path == '/l/zi22zilk0022')
            return self.responder('application/pdf', pdf([('VISTA PREVIA' if previa else 'INFORME DE VALIDACION') + f' - MODELO {modelo}',
                                                          f'Ejercicio: {ejercicio}', f'Declaracion de {len(texto)} caracteres', 'Sin errores']))
        if informativa and self.url.path.endswith('ServVali'):
            return self.responder(HTML, '<html><body><errores>' + '\r\n'.join(errores) + '</errores></body></html>')
        self.responder(HTML, errores_e(errores))

    # Filing and receipt -------------------------------------------------------------------------
    def presentar(self):
        nif, texto = self.campos.get('FIRNIF', ''), self.campos.get('F01', '')
        c = cabecera(texto)
        errores = ([] if self.certificado(nif) else [f'No se ha recibido un certificado del firmante {nif}']) + \
                  ([] if c else ['La declaración presentada no tiene una cabecera válida'])
        if errores:
            return self.responder(HTML, errores_e(errores))
        p = registrar(nif, c[0], c[1], firmante=self.campos.get('FIRNOMBRE') or self.campos.get('FIRNOM', ''))
        self.responder(HTML, '<html><body><CEL>%s</CEL><FEC>%s</FEC><HOR>%s</HOR><REG>%015d</REG><JUS>%s%015d</JUS></body></html>'
                       % (p['csv'], p['fecha'], p['hora'], p['numero'], c[0], p['numero']))

    def justificante(self):
        p = PRESENTACIONES.get(self.campos.get('CSV', ''))
        if not p or not self.certificado(p['nif']):
            return self.responder(HTML, '<html><body>No existe ningún justificante con ese CSV para este certificado</body></html>')
        self.responder('application/pdf', pdf(['JUSTIFICANTE DE PRESENTACION', f'NIF del presentador: {p["nif"]}', f'Firmante: {p.get("firmante", "")}', f'Modelo: {p["modelo"]}',
                                               f'Ejercicio: {p["ejercicio"]}', f'Fecha: {p["fecha"]} {p["hora"]}', f'CSV: {p["csv"]}']
                                              + ([f'Registros: {p["registros"]}'] if 'registros' in p else [])))

    # TicketGOV ----------------------------------------------------------------------------------
    def ticket(self, codigo, mensaje, **mas):
        self.responder('text/plain', '', [('CODIGO', codigo), ('MENSAJE', mensaje)] + list(mas.items()))

    def iniciar_envio(self):
        modelo, ejercicio = self.headers.get('MODELO', ''), self.headers.get('EJERCICIO', '')
        primero = self.cuerpo.decode('latin-1')
        if cabecera(primero) != (modelo, ejercicio):
            return self.ticket('1', f'El primer registro no corresponde al modelo {modelo} del ejercicio {ejercicio}', ESTADO='RECHAZADO')
        with cerrojo:
            envio = 'E%08d' % next(numeros)
            ENVIOS[envio] = dict(modelo=modelo, ejercicio=ejercicio, primero=primero, resto='')
        self.ticket('0', 'Envio iniciado', IDENVIO=envio, ESTADO='INICIADO', SIGBLOQUE='1')

    def enviar_datos(self):
        envio = ENVIOS.get(self.headers.get('IDENVIO', ''))
        if not envio:
            return self.ticket('2', 'El envio %s no existe' % self.headers.get('IDENVIO', ''), ESTADO='ERROR')
        envio['resto'] += self.cuerpo.decode('latin-1')
        self.ticket('0', 'Bloque recibido', ESTADO='FINALIZADO')

    def presentar_envio(self):
        envio, nif = ENVIOS.get(self.headers.get('IDENVIO', '')), self.headers.get('FIRNIF', '')
        if not envio:
            return self.ticket('2', 'El envio %s no existe' % self.headers.get('IDENVIO', ''), ESTADO='ERROR')
        if not self.certificado(nif):
            return self.ticket('3', f'El certificado no corresponde al firmante {nif}', ESTADO='ERROR')
        registros = 1 + len(envio['resto']) // len(envio['primero'])
        p = registrar(nif, envio['modelo'], envio['ejercicio'], registros=registros)
        self.ticket('0', 'Declaracion presentada', ESTADO='PRESENTADO', CSV=p['csv'], EXPEDIENTE='%s%015d' % (p['modelo'], p['numero']),
                    NUMEROREGISTROS=str(registros))

    # Fiscal data --------------------------------------------------------------------------------
    def datos(self, c, ejercicio):
        return '\r\n'.join([('0DFIS' if 'razon' in c else '0DDFF') + ejercicio + c['nif']] + c['datos'])

    def datos_2013(self):
        c = CONTRIBUYENTES.get(self.campos.get('NIF', '').upper())
        if self.campos.get('MIC') == 'PIS':
            error = None if c and coincide(self.campos.get('APE'), c) and self.campos.get('REF') == c.get('referencia') \
                else 'El NIF, el primer apellido o la referencia no son correctos'
        else:
            error = self.no_autorizado(c, self.campos.get('NIF', ''))
        if error:
            return self.responder(HTML, f'<html><body><E01>{error}</E01></body></html>')
        self.responder(HTML, '<html><body><FIC>' + self.datos(c, self.campos.get('EJF', '')) + '</FIC></body></html>')

    def no_autorizado(self, c, nif):
        """Why the fiscal data of c may not be given: None when a client certificate of the
        taxpayer or its advisor came, a login session of the taxpayer's cookies, or (2015 by
        reference) the taxpayer's surname and hashed reference."""
        if not c:
            return f'No constan datos fiscales del NIF {nif}'
        galletas = dict(p.strip().split('=', 1) for p in self.headers.get('Cookie', '').split(';') if '=' in p)
        sesion = SESIONES.get((galletas.get('REFRENTA'), galletas.get('REFRENTAV'))) or SESIONES.get((galletas.get('PIN24H'), galletas.get('PIN24V')))
        if self.certificado(c['nif'], c.get('asesor')) or sesion == c['nif'] or \
                (coincide(self.campos.get('ape'), c) and self.campos.get('refRenta') == sha512(c.get('referencia', '-'))):
            return None
        return f'No está autorizado a obtener los datos fiscales del NIF {nif}'

    def descargar(self):
        nif = self.campos.get('nif', '').upper()
        c = CONTRIBUYENTES.get(nif)
        error = self.no_autorizado(c, nif)
        if error:
            return self.responder(HTML, error)
        self.responder('text/plain;charset=ISO-8859-1', self.datos(c, '20' + re.search(r'DF(\d\d)P', self.url.path)[1]))

    def acceder(self, raiz, c, error, galletas):
        """A REF or PIN login: <raiz> with status 0 and the session's cookies, or an error."""
        if error:
            return self.responder('text/xml;charset=ISO-8859-1', f'<{raiz}><status>1</status><error><codigo>{error[0]}</codigo>'
                                                                 f'<descripcion>{error[1]}</descripcion></error></{raiz}>')
        valores = [hashlib.sha1(os.urandom(16)).hexdigest().upper() for _ in galletas]
        SESIONES[tuple(valores[-2:])] = c['nif']
        self.responder('text/xml;charset=ISO-8859-1', f'<{raiz}><status>0</status></{raiz}>',
                       [('Set-Cookie', f'{g}={v}; Path=/') for g, v in zip(galletas, valores)])

    def acceder_referencia(self):
        c = CONTRIBUYENTES.get(self.campos.get('nif', '').upper())
        ok = c and self.campos.get('refRenta') == sha512(c.get('referencia', '-'))
        self.acceder('refrenta', c, None if ok else ('101', 'El NIF o la referencia no son correctos'), ['JSESSIONID', 'REFRENTA', 'REFRENTAV'])

    def acceder_pin(self):
        c = CONTRIBUYENTES.get(self.campos.get('NIF', '').upper())
        ok = c and self.campos.get('CLV') == sha512(c.get('clave', '-')) and self.campos.get('PIN') == c.get('pin')
        self.acceder('p24h', c, None if ok else ('201', 'La clave o el PIN no son correctos'), ['PIN24H', 'PIN24V'])

    # Address ratification and NIF check ---------------------------------------------------------
    def ratificado(self):
        nif = self.campos.get('NIF', '').upper()
        c = CONTRIBUYENTES.get(nif)
        if not c:
            respuesta = dict(status='KO', codigo_error='2', mensaje=f'El NIF {nif} no está identificado')
        elif not coincide(self.campos.get('ANR'), c):
            respuesta = dict(status='KO', codigo_error='3', mensaje=f'Los apellidos y nombre no corresponden al NIF {nif}')
        elif not self.certificado(nif, c.get('asesor')):
            respuesta = dict(status='KO', codigo_error='4', mensaje=f'El certificado no está autorizado para el NIF {nif}')
        else:
            respuesta = dict(status='OK', respuesta=dict(domicilioRatificado=c.get('ratificado', False)))
        self.responder('application/json; charset=ISO-8859-15', json.dumps(respuesta, ensure_ascii=False))

    def verificar_nif(self):
        sobre = '<?xml version="1.0" encoding="UTF-8"?><soapenv:Envelope xmlns:soapenv="http://schemas.xmlsoap.org/soap/envelope/"><soapenv:Body>%s</soapenv:Body></soapenv:Envelope>'
        if not self.connection.getpeercert():
            return self.responder('text/xml; charset=utf-8', (sobre % '<soapenv:Fault><faultcode>soapenv:Client</faultcode>'
                                  '<faultstring>Se requiere un certificado</faultstring></soapenv:Fault>').encode('utf-8'), codigo=500)
        salida = ''
        for e in ElementTree.fromstring(self.cuerpo).iter():
            if e.tag.split('}')[-1] == 'Contribuyente':
                d = {h.tag.split('}')[-1]: h.text or '' for h in e}
                c = CONTRIBUYENTES.get(d.get('Nif', '').upper())
                ok = nif_valido(d.get('Nif')) and c and coincide(d.get('Nombre'), c)
                salida += '<Contribuyente><Nif>%s</Nif><Nombre>%s</Nombre><Resultado>%s</Resultado></Contribuyente>' % (
                    escape(d.get('Nif', '')), escape(nombre(c) if ok else d.get('Nombre', '')), 'IDENTIFICADO' if ok else 'NO IDENTIFICADO')
        self.responder('text/xml; charset=utf-8', (sobre % f'<VNifV2Sal xmlns="{NS_VNIF}VNifV2Sal.xsd">{salida}</VNifV2Sal>').encode('utf-8'))


RUTAS = [
    (r'/(ServVali|zi22zilk0022|vistaprevia)$', Agencia.validar),
    (r'/PresBasica$', Agencia.presentar),
    (r'/es\.aeat\.dit\.adu\.eeca\.catalogo\.vis\.VisualizaSc$', Agencia.justificante),
    (r'/TGVI-JDIT/IniEnv$', Agencia.iniciar_envio),
    (r'/TGVI-JDIT/EnvDat$', Agencia.enviar_datos),
    (r'/TGVI-JDIT/PresEnv$', Agencia.presentar_envio),
    (r'/es13/l/pt(1vptlink1v|6hptlink6h)$', Agencia.datos_2013),
    (r'/(TestServlet|AjaxRef)$', Agencia.acceder_referencia),
    (r'/(EcoAcceso|es02genp24h1)$', Agencia.acceder_pin),
    (r'/(SvDesDF\d\dP(ei|we)|DesSocDF\d\dPei)$', Agencia.descargar),
    (r'/IsRatificadoExJson$', Agencia.ratificado),
    (r'/VNifV2SOAP$', Agencia.verificar_nif),
]


def main():
    carpeta = sys.argv[1]
    contexto = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    contexto.load_cert_chain(os.path.join(carpeta, 'servidor.crt'), os.path.join(carpeta, 'servidor.key'))
    contexto.load_verify_locations(os.path.join(carpeta, 'ca.crt'))
    contexto.verify_mode = ssl.CERT_OPTIONAL
    servidor = ThreadingHTTPServer(('127.0.0.1', 443), Agencia)
    servidor.socket = contexto.wrap_socket(servidor.socket, server_side=True)
    servidor.serve_forever()


if __name__ == '__main__':
    main()
