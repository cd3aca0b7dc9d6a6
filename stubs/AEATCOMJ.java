// STAND-IN for AEATCOMJ.jar, the separate tool that DatosFiscales starts for the 2015 fiscal data by
// reference: AEATCOMJ DFRet NIF surname reference false folder. It asks the stand-in agency for that
// taxpayer's 2015 data by NIF, surname and hashed reference, and leaves folder/NIF.dfp, or
// folder/NIF.txt with the reason.
import java.net.HttpURLConnection;
import java.net.URL;
import java.net.URLEncoder;
import java.nio.charset.Charset;
import java.nio.file.Files;
import java.nio.file.Paths;
import java.security.MessageDigest;

public class AEATCOMJ {
    public static void main(String[] a) throws Exception {
        Charset iso = Charset.forName("ISO-8859-15");
        String nif = a[1], respuesta;
        boolean datos = false;
        try {
            StringBuilder ref = new StringBuilder();
            for (byte b : MessageDigest.getInstance("SHA-512").digest(a[3].getBytes(iso))) ref.append(String.format("%02X", b));
            HttpURLConnection c = (HttpURLConnection) new URL("https://www1.agenciatributaria.gob.es/wlpl/DFPA-D152/SvDesDF15Pei").openConnection();
            c.setDoOutput(true);
            c.setRequestProperty("Content-Type", "application/x-www-form-urlencoded");
            c.getOutputStream().write(("nif=" + URLEncoder.encode(nif, "ISO-8859-15") + "&ape=" + URLEncoder.encode(a[2], "ISO-8859-15")
                    + "&refRenta=" + ref).getBytes(iso));
            respuesta = new String(c.getInputStream().readAllBytes(), iso);
            datos = String.valueOf(c.getContentType()).startsWith("text/plain") && respuesta.startsWith("0DDFF2015");
        } catch (Exception e) {
            respuesta = e.toString();
        }
        Files.write(Paths.get(a[5], nif + (datos ? ".dfp" : ".txt")), respuesta.getBytes(iso));
    }
}
